' Builds per-list activity rows for audit reports and walks SharePoint webs to count lists, build
' web and list ID filter strings, and read change logs. RunReport resets the shared progress
' counters and either handles the current web directly or hands off to WriteChangeLogItems, which
' walks sub webs. EnumerateListIds has three modes chosen by its arguments: counting matching
' lists, appending "ec.ListId" OR-conditions, or writing one activity row per list through
' AddListActivityRows and FillActivityDetails. The fields _totalListCount, _listsDone and
' _percentDone carry progress across these calls, and _reportTable with _reportAdapter receives
' each row. All methods except ProcessSpChanges use On Error, so a failing statement is skipped
' and execution continues at the next one.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region "Fields for Site Collection Reports"

    ''' <summary>
    ''' Writes one report row per list. It picks the cached activity rows whose listid matches this
    ''' list, sorted by ascending event time. It fills the web and list identity columns, adds first
    ''' and last activity details when any rows match, then saves the row. It also sets the shared
    ''' unavailable description, clearing it when the list has activity and setting a fixed message
    ''' when it has none. That value reflects whichever list was processed last. Errors are logged
    ''' under the label GetMaxAndMinEventTimeOfList.
    ''' </summary>
    Private Sub AddListActivityRows(ByVal web As SPWeb, ByVal listobj As SPList, ByVal SiteListTable As DataTable)
        On Error GoTo ErrHand
        Dim i As Integer = 0
        ' Checked before any work, so a cancelled run writes nothing for this list.
        If StatusUpdater.IsCancelRequested Then
            StatusUpdater.CancelProcess()
            Exit Sub
        End If
        Dim dataRows() As DataRow
        Dim filteredrow As DataRow
        ' The ascending eventtime order lets FillActivityDetails treat element 0 as the first
        ' activity and the last element as the latest. When nothing matches, the array is empty,
        ' and a row holding only the web and list columns is still written.
        dataRows = SiteListTable.Select("listid='" & listobj.ID.ToString() & "'", "eventtime asc")
        If dataRows IsNot Nothing Then
            i = dataRows.Length
            filteredrow = _reportTable.NewRow()
            filteredrow("web URL") = web.Url
            filteredrow("web Title") = web.Title
            filteredrow("list URL") = listobj.RootFolder.Url
            filteredrow("list name") = listobj.Title
            If i > 0 Then
                FillActivityDetails(filteredrow, dataRows)
                Common.ListActivityAndTransactionReportUnavailableDescription = ""
            Else
                Common.ListActivityAndTransactionReportUnavailableDescription = "No Transactions were performed for the given days or date range."
            End If
            _reportTable.Rows.Add(filteredrow)
            ' The single new row is pushed to the database at once, and clearing afterwards keeps
            ' _reportTable at no more than one pending row between lists.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            filteredrow = Nothing
            dataRows = Nothing
            i = 0
        End If
        Exit Sub
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetMaxAndMinEventTimeOfList", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Copies the first and last activity from the time-sorted rows into returnRow. For example,
    ''' rows at 09:00 by user A and 17:00 by user B give First = 09:00/A and Last = 17:00/B. A
    ''' single row fills both the First and Last columns with the same values. ToLocalTime treats an
    ''' eventtime of unspecified kind as UTC when converting.
    ''' </summary>
    Private Sub FillActivityDetails(ByRef returnRow As DataRow, ByRef dataRows() As DataRow)
        On Error GoTo ErrHand
        Dim count As Integer = 0

        count = dataRows.Length
        If count > 0 Then
            Dim activityTime As DateTime
            Dim transaction As String = ""
            Dim eventtype As String = ""
            Dim itemName As String = ""
            Dim itemUrl As String = ""
            Dim userName As String = ""
            ' If any of these columns holds DBNull, CStr fails. The handler then logs the error
            ' and resumes at the next line, so that variable keeps its empty default.
            itemName = CStr(dataRows(0)("ItemName"))
            itemUrl = CStr(dataRows(0)("ItemFullUrl"))
            userName = CStr(dataRows(0)("modifiedby"))
            activityTime = CDate(dataRows(0)("eventtime"))
            eventtype = CStr(dataRows(0)("eventtype"))
            returnRow("First Activity - Item Name") = itemName
            returnRow("First Activity - Item Url") = itemUrl
            returnRow("First Activity Date") = activityTime.ToLocalTime
            ' The user name column is only assigned when a name exists, so otherwise it keeps the
            ' row's default value.
            If Not String.IsNullOrEmpty(userName) Then
                returnRow("First Activity - User Name") = userName
            End If
            transaction = GetTransactionType(eventtype)
            returnRow("First Activity - Transaction") = transaction
            If count > 1 Then
                Dim lastEventType As String = ""

                ' The last-row values are assigned directly without CStr, so a DBNull here is
                ' stored as is rather than raising an error.
                returnRow("Last Activity - Item Name") = dataRows(count - 1)("ItemName")
                returnRow("Last Activity - Item Url") = dataRows(count - 1)("ItemFullUrl")
                returnRow("Last Activity Date") = CDate(dataRows(count - 1)("eventtime")).ToLocalTime
                returnRow("Last Activity - User Name") = dataRows(count - 1)("modifiedby")
                lastEventType = CStr(dataRows(count - 1)("eventtype"))
                transaction = ""
                transaction = GetTransactionType(lastEventType)
                ' The Last transaction column is written only when GetTransactionType returns text
                ' for the latest event type.
                If Not String.IsNullOrEmpty(transaction) Then
                    returnRow("Last Activity - Transaction") = transaction
                End If
            Else
                ' When there is only one activity, it is both the first and the last, so the
                ' values read above are reused.
                returnRow("Last Activity - Item Name") = itemName
                returnRow("Last Activity - Item Url") = itemUrl
                returnRow("Last Activity Date") = activityTime.ToLocalTime
                If Not String.IsNullOrEmpty(userName) Then
                    returnRow("Last Activity - User Name") = userName
                End If
                returnRow("Last Activity - Transaction") = transaction
            End If
        End If
        Exit Sub
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddListActivityDetailsToDataRow", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub


    ''' <summary>
    '''  Getting  lists  count of the Site  specified site for given reportScope
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="count"></param>
    ''' <remarks></remarks>
    Private Sub CountLists(ByVal web As SPWeb, ByRef count As Integer)
        ' Adds to the caller's count, passed by reference, so the caller must supply the starting
        ' value. With a template filter, counting is handed to EnumerateListIds, which visits sub
        ' webs itself. With "All", every list is counted and sub webs are visited only when
        ' _reportScope is 1. For example, a root web with 10 lists and sub webs with 4 and 6
        ' raises count by 20.
        On Error GoTo ErrHand
        If (_listTemplateFilter <> "All") Then
            EnumerateListIds(web, web.Lists, "", False, Nothing, True, count)
        Else
            count = count + web.Lists.Count

            ' Retrieves sub webs if they are marked to be included
            If _reportScope = 1 Then
                Dim subweb As SPWeb

                If web.Webs.Count > 0 Then
                    For Each subweb In web.Webs
                        CountLists(subweb, count)
                        ' Each sub web taken from the enumeration is disposed once its lists and
                        ' descendants have been counted.
                        subweb.Dispose()
                    Next
                End If
            End If
        End If
        Exit Sub
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListCount", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Resolves a web's URL and title from GUID strings and caches them as "url|title" under the
    ''' web GUID, so each web is opened only once per cache. On a cache hit, the stored text is
    ''' split on "|" into the two outputs. An empty webGUID leaves both outputs unchanged. Errors
    ''' are logged under the label GetWebUrlAndTitleFromGUID().
    ''' </summary>
    Private Sub GetWebUrlAndTitle(ByVal siteGUID As String, ByVal webGUID As String, ByRef WebGUIDHashTable As Hashtable, ByRef WebUrl As String, ByRef WebTitle As String)
        On Error GoTo ErrHand
        Dim WebUrlAndTitle As String = ""
        Dim siteGuidObj As New Guid(), WebGuidObj As New Guid()
        If Not String.IsNullOrEmpty(webGUID) Then
            If Not WebGUIDHashTable.ContainsKey(webGUID) Then
                WebGuidObj = New Guid(webGUID)
                siteGuidObj = New Guid(siteGUID)
                ' The site and web opened here are disposed below once their values have been
                ' copied. If OpenWeb returns Nothing, nothing is cached, so a later call tries
                ' again.
                Dim site As New SPSite(siteGuidObj)
                Dim web As SPWeb = site.OpenWeb(WebGuidObj)
                If Not web Is Nothing Then
                    WebUrl = web.Url
                    WebTitle = web.Title
                    WebUrlAndTitle = WebUrl + "|" + WebTitle
                    WebGUIDHashTable.Add(webGUID, WebUrlAndTitle)
                End If
                WebUrlAndTitle = ""
                WebGuidObj = Nothing
                siteGuidObj = Nothing
                If Not web Is Nothing Then web.Dispose()
                site.Dispose()
                web = Nothing
            Else
                ' The cache holds values as Object, so CStr recovers the combined string before it
                ' is split.
                WebUrlAndTitle = CStr(WebGUIDHashTable(webGUID))
                Dim values() As String = WebUrlAndTitle.Split("|"c)
                If values IsNot Nothing Then
                    If values.Length > 0 Then
                        WebUrl = values(0)
                        WebTitle = values(1)
                        values = Nothing
                    End If
                End If
                WebUrlAndTitle = ""
            End If
            webGUID = ""
            siteGUID = ""
        End If
        Exit Sub
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebUrlAndTitleFromGUID()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds an OR chain of "ec.WebID='guid'" conditions covering the given web and, through
    ''' GetSubSitesGUID, every descendant web. The trailing OR is then stripped. For example, a root
    ''' R with one sub web S ends as conditions for R and S joined by a single OR. Nothing passed in
    ''' gives an empty string.
    ''' </summary>
    Private Function BuildWebIdFilter(ByVal site As SPWeb) As String
        Dim strGUIDs As String = ""
        On Error GoTo ErrHand

        If site IsNot Nothing Then
            strGUIDs = strGUIDs & " ec.WebID='" + site.ID.ToString() + "' OR "
            If site.Webs.Count > 0 Then
                strGUIDs = GetSubSitesGUID(site, strGUIDs)
            End If
            ' Trimming first makes the string end exactly in "OR" when conditions were appended,
            ' so removing two characters drops the final operator.
            strGUIDs = Trim(strGUIDs)
            If strGUIDs.StartsWith(",") Then
                strGUIDs.Remove(0, 1)
            End If
            If strGUIDs.EndsWith("OR") Then
                strGUIDs = strGUIDs.Remove(strGUIDs.Length - 2, 2)
            End If
            site = Nothing
        End If
        Return strGUIDs
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteGUIDs()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Walks the web tree depth first and appends one WebID condition per descendant before
    ''' descending into that descendant's own sub webs. The string returned by each recursive call
    ''' replaces the accumulator, so conditions build up in visiting order.
    ''' </summary>
    Private Function GetSubSitesGUID(ByVal site As SPWeb, ByVal siteGUIDs As String) As String
        Dim subWebs As SPWebCollection = Nothing

        On Error GoTo ErrHand
        subWebs = site.Webs
        If subWebs IsNot Nothing Then
            If subWebs.Count > 0 Then

                Dim subWeb As SPWeb
                For Each subWeb In subWebs
                    If subWeb IsNot Nothing Then
                        siteGUIDs = siteGUIDs & " ec.WebID='" + subWeb.ID.ToString + "' OR "
                        ' Trimming after each append removes the leading space added by the first
                        ' condition and the trailing space after OR.
                        siteGUIDs = Trim(siteGUIDs)
                        If subWeb.Webs.Count > 0 Then
                            siteGUIDs = GetSubSitesGUID(subWeb, siteGUIDs)
                        End If
                        ' A sub web is disposed only after its whole subtree has been visited.
                        subWeb.Dispose()
                    End If
                Next
            End If
            subWebs = Nothing
        End If
        siteGUIDs = Trim(siteGUIDs)
        Return siteGUIDs
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSubSitesGUID()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Function
#End Region


    ''' <summary>
    ''' Enumerating list  ID's For the specified  listType
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnumerateListIds(ByVal web As SPWeb, ByVal webAllLists As SPListCollection, ByRef listIDs As String, Optional ByVal includeListGUIDCondition As Boolean = False, Optional ByVal listObjTable As DataTable = Nothing, Optional ByRef getCount As Boolean = False, Optional ByRef count As Integer = 0)


        ' The arguments select the mode. When getCount is True, matching lists are added to count.
        ' When includeListGUIDCondition is True, an activity row is written per list from
        ' listObjTable. Otherwise "ec.ListId" conditions are appended to listIDs.
        ' _listTemplateFilter is either "All" or one or more template names separated by "|". A
        ' list qualifies when its BaseTemplate equals the Type of a template on this web whose
        ' Name matches. When _reportScope is 1, the same mode is applied to every sub web.
        On Error GoTo ErrHand

        Dim list As SPList
        Dim listTemplate As SPListTemplate
        Dim listTemplates As SPListTemplateCollection
        Dim ListType As String

        Dim listTypeAndIDFromTypeName() As String
        Dim listtempl As Int32
        Dim subWeb As SPWeb
        Dim webAllSubLists As SPListCollection
        If web IsNot Nothing Then
            If CommonFunctions2.IsValidUrl(web.Url, _isScheduledTask, False, Nothing) Then
                If _listTemplateFilter <> "All" Then
                    ListType = ""
                    listTemplates = web.ListTemplates

                    If _listTemplateFilter.Contains("|") Then
                        listTypeAndIDFromTypeName = _listTemplateFilter.Split("|"c)
                    Else
                        ' A single filter name is placed in element 0 of a two-element array.
                        ReDim listTypeAndIDFromTypeName(1)
                        listTypeAndIDFromTypeName(0) = _listTemplateFilter
                    End If

                    For Each listTemplate In listTemplates
                        For listtempl = 0 To listTypeAndIDFromTypeName.Length - 1
                            If listTemplate.Name = listTypeAndIDFromTypeName(listtempl) Then
                                ' The template's type is held as text, and the comparison below
                                ' converts it to match the list's numeric base template.
                                ListType = listTemplate.Type
                                For Each list In webAllLists
                                    ' Cancellation is checked for every list, using either the
                                    ' status updater or the local flag, and stops the whole
                                    ' enumeration.
                                    If StatusUpdater.IsCancelRequested Or _cancelRequested Then
                                        StatusUpdater.CancelProcess()
                                        Exit Sub
                                    End If
                                    If CInt(list.BaseTemplate) = ListType Then
                                        If getCount Then
                                            count = count + 1
                                        Else
                                            If includeListGUIDCondition Then
                                                _listsDone = _listsDone + 1
                                                ' This is the percentage of lists done. For example,
                                                ' 3 of 12 lists gives 25. _totalListCount must
                                                ' already hold the total before this mode runs, and
                                                ' _listsDone keeps growing across all recursion
                                                ' levels.
                                                _percentDone = CInt((_listsDone * 100) / _totalListCount)
                                                StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information ..." & vbCrLf & " Web URL: " & web.Url & vbCrLf & " List Url: " & list.RootFolder.Url, _percentDone)
                                                AddListActivityRows(web, list, listObjTable)

                                            Else
                                                ' listIDs is passed by reference, so conditions from
                                                ' this web and from recursive sub web calls build up
                                                ' in one string, each followed by " OR".
                                                listIDs = listIDs & " ec.ListId='" + list.ID.ToString() + "' OR "
                                                listIDs = Trim(listIDs)
                                            End If
                                        End If
                                    End If
                                Next
                                ' Cleared so the next matching template name starts without a
                                ' stale type.
                                ListType = ""
                            End If
                        Next
                    Next
                Else
                    ' With "All", only the activity-row mode processes lists here. The count and
                    ' ID modes add nothing at this level, and CountLists counts "All" directly.
                    If includeListGUIDCondition Then
                        For Each list In webAllLists
                            _listsDone = _listsDone + 1
                            _percentDone = CInt((_listsDone * 100) / _totalListCount)
                            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information ..." & vbCrLf & " Web URL: " & web.Url & vbCrLf & " List Url: " & list.RootFolder.Url, _percentDone)
                            AddListActivityRows(web, list, listObjTable)
                        Next
                    End If
                End If
                If _reportScope = 1 Then
                    For Each subWeb In web.Webs
                        If StatusUpdater.IsCancelRequested Or _cancelRequested Then
                            StatusUpdater.CancelProcess()
                            Exit Sub
                        End If
                        webAllSubLists = subWeb.Lists
                        If getCount Then
                            ' Each recursive call passes the same mode. In count mode, count is
                            ' passed by reference, so totals from every level add up.
                            EnumerateListIds(subWeb, webAllSubLists, "", False, Nothing, True, count)
                        Else
                            If includeListGUIDCondition Then
                                EnumerateListIds(subWeb, webAllSubLists, "", True, listObjTable, False, 0)
                            Else
                                EnumerateListIds(subWeb, webAllSubLists, listIDs, False, Nothing)
                            End If

                        End If
                        If Not subWeb Is Nothing Then
                            ' Each sub web is closed, disposed and followed by a forced collection
                            ' before the next one, which releases its memory before the tree walk
                            ' continues.
                            subWeb.Close()
                            subWeb.Dispose()
                            subWeb = Nothing
                        End If
                        GC.Collect()
                    Next
                End If
            End If
        End If
        Exit Sub
ErrHand:
        ' web.Url is added to the log entry so a failure can be traced to its web.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateListIDs()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next

    End Sub


#Region "Report Generation Functions"


    ''' <summary>
    ''' Resets all progress counters before a run. Scopes 2 and 3 process only _currentWeb, and
    ''' _totalListCount is fixed at 1 for them. Every other scope goes through WriteChangeLogItems.
    ''' With On Error Resume Next, a failing call here is skipped without being logged.
    ''' </summary>
    Private Sub RunReport(ByVal reportgeneratetype As ReportScope)
        On Error Resume Next
        _totalListCount = 0
        _percentDone = 0
        _listsDone = 0
        _changeCount = 0
        _changesVisited = 0
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        ' The report type chooses the handler, and a type not listed here does nothing for scopes
        ' 2 and 3.
        If _reportScope = 3 Or _reportScope = 2 Then
            _totalListCount = 1
            If reportgeneratetype = ReportScope.None Then
                ProcessSpChanges(_currentWeb, ReportScope.None)
            ElseIf reportgeneratetype = ReportScope.RestoreLogReport Then
                ProcessSpChanges(_currentWeb, ReportScope.RestoreLogReport)
            ElseIf reportgeneratetype = ReportScope.SharePointEventsReport Then
                AddDeletedItemRows(_currentWeb, reportgeneratetype)
            ElseIf reportgeneratetype = ReportScope.WorkFlowInformationReport Then
                AddListActivityRows(_currentWeb, reportgeneratetype)
            End If
        Else
            WriteChangeLogItems(_currentWeb, reportgeneratetype)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when _reportScope is 1. It processes startSite, then each child web. For the three
    ''' change-log report types it recurses, so the whole tree is covered. For
    ''' WorkFlowInformationReport it handles the direct children only and does not descend further
    ''' from here. Cancellation is checked before the start web and before each child.
    ''' </summary>
    Private Sub WriteChangeLogItems(ByVal startSite As SPWeb, ByVal reportgeneratetype As ReportScope)
        On Error GoTo ErrHand
        Dim web As SPWeb
        If Not startSite Is Nothing Then
            If ShouldCancelCollection() Then Exit Sub
            If CommonFunctions2.IsValidUrl(startSite.Url, _isScheduledTask, False, Nothing) Then
                If _reportScope = 1 Then
                    If reportgeneratetype = ReportScope.None Then
                        ProcessSpChanges(startSite, ReportScope.None)
                    ElseIf reportgeneratetype = ReportScope.RestoreLogReport Then
                        ProcessSpChanges(startSite, ReportScope.RestoreLogReport)
                    ElseIf reportgeneratetype = ReportScope.SharePointEventsReport Then
                        AddDeletedItemRows(startSite, reportgeneratetype)
                    ElseIf reportgeneratetype = ReportScope.WorkFlowInformationReport Then
                        AddListActivityRows(startSite, reportgeneratetype)
                    End If
                    Dim webs As SPWebCollection = startSite.Webs
                    For Each web In webs
                        If ShouldCancelCollection() Then Exit Sub
                        If reportgeneratetype = ReportScope.None Then
                            WriteChangeLogItems(web, reportgeneratetype)
                        ElseIf reportgeneratetype = ReportScope.RestoreLogReport Then
                            WriteChangeLogItems(web, reportgeneratetype)
                        ElseIf reportgeneratetype = ReportScope.SharePointEventsReport Then
                            WriteChangeLogItems(web, reportgeneratetype)
                        ElseIf reportgeneratetype = ReportScope.WorkFlowInformationReport Then
                            AddListActivityRows(web, reportgeneratetype)
                        End If
                        ' Every child web from the enumeration is disposed after it has been
                        ' handled.
                        web.Dispose()
                    Next
                End If
            End If
        End If
        Exit Sub

ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteChangeLogItemsInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & startSite.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads changes using the tokens and query from TryGetStartAndEndTokens, then passes them to
    ''' WriteChangeRows. Scope 3 queries _currentList, and other scopes query the web. Across calls,
    ''' it keeps the earliest first-change time seen in
    ''' Common.ChangeLogReportsDataAvailableSinceDate.
    ''' </summary>
    Private Sub ProcessSpChanges(ByVal site As SPWeb, ByVal reportgeneratetype As ReportScope)
        Try
            Dim starttoken As SPChangeToken = Nothing
            Dim endToken As SPChangeToken = Nothing
            Dim changequery As SPChangeQuery = Nothing
            Dim changes As SPChangeCollection
            Dim hasTokens As Boolean = TryGetStartAndEndTokens(site, reportgeneratetype, starttoken, endToken, changequery, Nothing)
            changes = Nothing
            If hasTokens Then
                If changequery IsNot Nothing Then
                    If _reportScope = 3 Then
                        changes = _currentList.GetChanges(changequery)
                    Else
                        changes = site.GetChanges(changequery)
                    End If
                End If


                If Not changes Is Nothing Then
                    Dim FirstChangeOccur As DateTime = CommonFunctions.GetFirstChangeTime(changes)
                    ' A DateTime compared with Nothing tests for its default value. An unset
                    ' shared date takes this web's first change time. Otherwise it keeps the
                    ' earlier of the two, so a stored 10:00 and a first change at 09:30 leave
                    ' 09:30.
                    If (Common.ChangeLogReportsDataAvailableSinceDate = Nothing And FirstChangeOccur <> Nothing) Then
                        Common.ChangeLogReportsDataAvailableSinceDate = FirstChangeOccur
                    ElseIf (Common.ChangeLogReportsDataAvailableSinceDate <> Nothing And FirstChangeOccur <> Nothing) Then
                        If (Common.ChangeLogReportsDataAvailableSinceDate > FirstChangeOccur) Then
                            Common.ChangeLogReportsDataAvailableSinceDate = FirstChangeOccur
                        End If
                    End If
                    WriteChangeRows(site, reportgeneratetype, changes, changequery, starttoken)
                End If
            End If
            site = Nothing
            changes = Nothing
        Catch ex As Exception
            ' Failures are logged with the web URL, and no changes are written for that web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPChanges()", Err.Number & vbTab & Err.Description & vbTab & site.Url)
        End Try

    End Sub

#End Region

End Class
