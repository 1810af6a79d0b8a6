' Builds SharePoint list activity and transaction reports by composing SQL text over the event
' cache, running it through QueryContentDatabases, and writing the results into _reportTable.
' BuildQuery supplies the WHERE clause: a scope condition from the scope mode (3 one list, 2 one
' web, 1 a web and all its subwebs via GetSiteGUIDs and GetSubSitesGUID), or from EnumerateListIds
' when list templates are filtered, then an event-type filter and a date window.
' GetSPChangeLogItemsInformation writes one row per event. GetListActivityInformation1 writes one
' row per list, holding its first and last event through AddListActivityDetailsToDataRow. Rows
' added here are pushed through _reportAdapter.Update and the table is cleared right away, and
' errors are logged before execution resumes at the next statement.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Private Variables"

    ''' <summary>
    ''' Length in days of the relative window, counted back from today's UTC date. It is replaced by
    ''' the shared ReportDays only when the shared range has changed and _daysRangeLocked is not
    ''' True.
    ''' </summary>
    Private _reportDays As Integer

    ''' <summary>
    ''' These progress counters are set back to zero at the start of each
    ''' GetListActivityInformation1 run, before any list is enumerated.
    ''' </summary>
    Private _totalItems As Integer
    Private _percentComplete As Integer
    Private _completedWebs As Integer

#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Returns SQL text in one of two shapes. With bIsGetLastModifiedByUser it reads listId and
    ''' event fields from the event cache alone, for per-list first and last activity. Otherwise it
    ''' joins alldocs on DocId to get LeafName and size for per-event rows. The prefix ends in
    ''' "where " or in the join's "and ", so the scope clause appended next completes it.
    ''' </summary>
    Private Function BuildQuery(ByVal nNoOfDaysFilter As ChangeKind, Optional ByVal bIsGetLastModifiedByUser As Boolean = False) As String

        On Error Resume Next
        Dim sQuery As String = ""
        Dim sListName As String = ""
        Dim sSiteIDs As String = ""
        Dim dtStartDate, dtEndDate, StartDate As DateTime
        If bIsGetLastModifiedByUser Then
            'To get the last modified by user
            sQuery = "Select distinct ec.SiteId,ec.webId,ec.listId,ec.ItemName,ec.ItemFullUrl,ec.eventtime,ec.modifiedby,ec.EventType from eventcache ec where "
        Else
            'Query For Listvise Details
            sQuery = "Select distinct ec.EventTime,ec.SiteId,ec.WebId,ec.DocId,ec.ItemName,ec.ItemFullUrl,ec.ModifiedBy,d.LeafName,d.size,ec.EventType from EventCache ec inner join alldocs d on ec.DocId=d.Id and "

        End If

        ' Mode 3 limits rows to _list and mode 2 to _web. Mode 1 uses a parenthesised OR chain of
        ' WebID tests. Whenever _listTemplateNames is not "All", the list-id chain from
        ' EnumerateListIds is used in place of the web scope in modes 1 and 2.
        If _scopeMode = 3 Then
            sQuery += " ec.listId ='" & _list.ID.ToString & "'"
        Else
            If _listTemplateNames = "All" Then
                If _scopeMode = 2 Then
                    sQuery += " ec.WebId ='" & _web.ID.ToString & "'"
                ElseIf _scopeMode = 1 Then
                    sSiteIDs = GetSiteGUIDs(_web)
                    sQuery += " (" & sSiteIDs & ") "
                End If
            Else

                ' The list condition is accumulated in sListName as an OR chain. The trailing OR
                ' it leaves is cut below, before the chain is wrapped in parentheses.
                EnumerateListIds(_web, _web.Lists, sListName, False, Nothing, False, 0)

                ' Trim first so EndsWith sees the final OR. For example, "A OR B OR " trims to "A
                ' OR B OR", and removing two characters leaves "A OR B ".
                sListName = sListName.Trim()
                If sListName.EndsWith("OR") Then
                    sListName = sListName.Remove(sListName.Length - 2, 2)
                End If
                sQuery += " (" & sListName & ") "
            End If
        End If


        If Not String.IsNullOrEmpty(sQuery) Then

            ' The event codes match the labels GetTypeOfTransaction gives: 4097 Item Added, 8194
            ' Item Modified and 16388 Item Deleted. LastModified keeps every event type but
            ' requires a ModifiedBy value, and any other ChangeKind adds no type filter.
            If nNoOfDaysFilter = ChangeKind.None Then
                sQuery += " and ec.EventType=4097 "
            ElseIf nNoOfDaysFilter = ChangeKind.Modified Then
                sQuery += " and ec.EventType=8194 "
            ElseIf nNoOfDaysFilter = ChangeKind.Deleted Then
                sQuery += " and ec.EventType=16388 "
            ElseIf nNoOfDaysFilter = ChangeKind.LastModified Then
                sQuery += " and ec.Modifiedby is not null "
            End If

            ' When the shared date range has not changed, the relative day window is forced on.
            ' Explicit start and end dates therefore apply only when IsReportDaysDateRangeChanged
            ' is True and ReportDaysOptionSelected is False.
            If Not Pelvera.PELMEDOR.Common.IsReportDaysDateRangeChanged Then
                Pelvera.PELMEDOR.Common.ReportDaysOptionSelected = True
            End If
            If Pelvera.PELMEDOR.Common.ReportDaysOptionSelected = True Then
                If Not _daysRangeLocked = True Then
                    If Pelvera.PELMEDOR.Common.IsReportDaysDateRangeChanged Then
                        _reportDays = Pelvera.PELMEDOR.Common.ReportDays
                    End If
                End If
                ' The lower bound is midnight of today's UTC date minus _reportDays. With 7 days
                ' on day 10, the filter keeps events from day 3 at 00:00:00. The upper bound is
                ' the newest EventTime in the cache, not the current time.
                StartDate = DateTime.UtcNow
                dtStartDate = StartDate.Date
                dtEndDate = dtStartDate.AddDays(-_reportDays)
                ' Dates use the invariant culture and a fixed ISO-like pattern, so the SQL text
                ' does not vary with the thread culture.
                sQuery += " and ec.EventTime >='" & dtEndDate.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "' and ec.EventTime <=" & "(select max(Eventtime) from EventCache)"
            Else
                ' The end date is moved to 23:59:59 local time so the whole last day is included.
                ' Both bounds are then converted from local time to UTC, matching the UtcNow-based
                ' relative window and the ToLocalTime conversion applied when rows are read.
                dtStartDate = Pelvera.PELMEDOR.Common.ReportStartDate
                dtEndDate = Pelvera.PELMEDOR.Common.ReportEndDate
                dtEndDate = New DateTime(dtEndDate.Year, dtEndDate.Month, dtEndDate.Day, 23, 59, 59, DateTimeKind.Local)
                sQuery += " and " + _
                        "ec.EventTime >='" & dtStartDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & _
                        "' and ec.EventTime <='" & dtEndDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
        End If
        Return sQuery
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "BuildQuery", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next

    End Function

    ''' <summary>
    ''' Writes one report row per event returned for nFilter. The filter chooses both the query and
    ''' which column group is filled: Created, Modified or Deleted, or Transaction and Performed By
    ''' for LastModified.
    ''' </summary>
    Private Sub GetSPChangeLogItemsInformation(ByVal nFilter As ChangeKind)

        On Error GoTo HandleException
        Dim SQLSelect As String = ""
        Dim nCount As Integer = 0
        Dim nMaxCount As Integer = 0
        Dim dtData As DataTable = New DataTable
        Dim hashWebIdMapping As New Hashtable
        Dim sUserName As String = ""
        Dim sDisplayName As String = ""
        Dim sWebID As String = ""
        Dim sWebUrl As String = ""
        Dim sWebTitle As String = ""
        Dim sUserHash As New Hashtable
        Dim sbUserID As String = ""
        Dim nProgressReportStartsAt As Integer = 0
        Dim oRow As DataRow
        Dim dContentDBSize As Decimal
        ' Maps display name to login name. Hashtable.Add throws on a repeated name; the error
        ' is logged, the repeat is skipped and the first login is kept.
        For Each oSPUser As SPUser In _web.SiteUsers
            sUserHash.Add(oSPUser.Name, oSPUser.LoginName)
        Next
        If nFilter = ChangeKind.None Then
            'Query for Created
            SQLSelect = BuildQuery(ChangeKind.None)
        ElseIf nFilter = ChangeKind.Modified Then
            'Query for Modified
            SQLSelect = BuildQuery(ChangeKind.Modified)
        ElseIf nFilter = ChangeKind.Deleted Then
            'Query for Deleted
            SQLSelect = BuildQuery(ChangeKind.Deleted)
        ElseIf nFilter = ChangeKind.LastModified Then
            'Query for Distinct Item Url
            SQLSelect = BuildQuery(ChangeKind.LastModified)
        End If
        ' An empty result sets the shared unavailable description to a message, and a non-empty
        ' one clears it. Whichever report runs last decides its value.
        dtData = QueryContentDatabases(_web, SQLSelect, "")
        nMaxCount = dtData.Rows.Count

        If nMaxCount > 0 Then
            Pelvera.PELMEDOR.Common.ListActivityAndTransactionReportUnavailableDescription = ""
            For Each DataToSQL As DataRow In dtData.Rows
                nCount += 1
                ' When ProgressReport returns True, the run stops at once. Rows already written
                ' stay in the target, because each row was sent through Update as it was built.
                If ProgressReport() Then
                    Exit Sub
                End If
                ' Percentage of rows handled so far. Row 3 of 8 gives 37.5, which CInt rounds to
                ' even, giving 38.
                nProgressReportStartsAt = CInt((nCount * 100) / nMaxCount) 'Division is formed to increment the percentage
                oRow = _reportTable.NewRow()
                ' In mode 1 rows can come from any subweb, so the URL and title are resolved per
                ' row. Here sWebID holds the SiteId column and sbUserID the WebId column, and
                ' hashWebIdMapping caches each lookup. When WebId is empty, the previous row's URL
                ' and title are reused.
                If _scopeMode = 1 Then
                    sWebID = DataToSQL("SiteId").ToString
                    sbUserID = DataToSQL("WebId").ToString
                    If Not String.IsNullOrEmpty(sbUserID) Then
                        GetWebUrlAndTitleFromGUID(sWebID, sbUserID, hashWebIdMapping, sWebUrl, sWebTitle)
                        sbUserID = ""
                        sWebID = ""
                    End If
                Else
                    sWebUrl = _web.Url
                    sWebTitle = _web.Title
                End If
                oRow.Item("Web URL") = sWebUrl
                oRow.Item("Web TitLe") = sWebTitle
                oRow.Item("Item URL") = DataToSQL("ItemFullUrl")
                oRow.Item("Item Name") = DataToSQL("LeafName")

                ' sUserHash keys are display names and its values are login names. On a hit
                ' sDisplayName receives the login name; on a miss it stays empty. The "User Name"
                ' columns take sDisplayName and the "Display Name" columns take sUserName.
                sUserName = DataToSQL("ModifiedBy")


                If sUserHash.ContainsKey(sUserName) Then
                    sDisplayName = sUserHash.Item(sUserName)
                Else
                    sUserName = sUserName
                End If
                If nFilter = ChangeKind.None Then
                    oRow.Item("Created By - User Name") = sDisplayName
                    oRow.Item("Created By - Display Name") = sUserName
                    oRow.Item("Created Date") = Pelvera.PELMEDOR.Common.FormatDateTime(DataToSQL("EventTime")).ToLocalTime

                ElseIf nFilter = ChangeKind.Modified Then
                    oRow.Item("Modified By - User Name") = sDisplayName
                    oRow.Item("Modified By - Display Name") = sUserName
                    oRow.Item("Modified Date") = Pelvera.PELMEDOR.Common.FormatDateTime(DataToSQL("EventTime")).ToLocalTime
                ElseIf nFilter = ChangeKind.Deleted Then
                    oRow.Item("Deleted By - User Name") = sDisplayName
                    oRow.Item("Deleted By - Display Name") = sUserName
                    oRow.Item("Deleted Date") = Pelvera.PELMEDOR.Common.FormatDateTime(DataToSQL("EventTime")).ToLocalTime
                ElseIf nFilter = ChangeKind.LastModified Then
                    Dim sEventType As String = ""
                    ' Uses the same code-to-label mapping as GetTypeOfTransaction. Here, though,
                    ' any unmapped code is first logged with its item URL and then labelled "Other
                    ' Events", so sEventType is never empty.
                    If DataToSQL("EventType") = "4097" Then
                        sEventType = "Item Added"
                    ElseIf DataToSQL("EventType") = "8194" Then
                        sEventType = "Item Modified"
                    ElseIf DataToSQL("EventType") = "16388" Then
                        sEventType = "Item Deleted"
                    ElseIf DataToSQL("EventType") = "131081" Then
                        sEventType = "Item Restored"
                    ElseIf DataToSQL("EventType") = "32768" Then
                        sEventType = "Item Renamed"
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "()", "ItemFullUrl: " & DataToSQL("ItemFullUrl"), "   EventType: " & DataToSQL.Item("EventType"))
                        sEventType = "Other Events"
                    End If
                    If Not String.IsNullOrEmpty(sEventType) Then
                        oRow.Item("Transaction") = sEventType
                    End If
                    oRow.Item("Transaction Date") = Pelvera.PELMEDOR.Common.FormatDateTime(DataToSQL("EventTime")).ToLocalTime
                    oRow.Item("Performed By - User Name") = sDisplayName
                    oRow.Item("Performed By - Display Name") = sUserName
                End If

                ' Converts size from bytes to MB, rounded to 3 decimals, or to 4 when 3 would show
                ' zero. For example, 512 bytes is 0.00048828125 MB; that rounds to 0.000 at 3
                ' decimals and 0.0005 at 4. A zero size or a DBNull leaves the column unset.
                If Not IsDBNull(DataToSQL("size")) Then
                    dContentDBSize = CDec(DataToSQL("size") / (1024 * 1024))
                    If dContentDBSize > 0 Then
                        Dim dContentDBSizeMB As Decimal = dContentDBSize
                        dContentDBSize = Decimal.Round(dContentDBSize, 3)
                        If dContentDBSize = CDec(0.0) Then
                            dContentDBSize = Decimal.Round(dContentDBSizeMB, 4)
                        End If
                        oRow.Item("Size (in MB)") = dContentDBSize
                    End If
                End If
                ' Rows.Clear removes rows without marking them Deleted, so the next Update does
                ' not delete what was just written. The table holds only the current row each time
                ' Update runs.
                _reportTable.Rows.Add(oRow)
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                ' Reset so the next row's user lookup starts empty rather than inheriting this
                ' row's names.
                sUserName = ""
                sDisplayName = ""
                oRow = Nothing
            Next
        Else
            Pelvera.PELMEDOR.Common.ListActivityAndTransactionReportUnavailableDescription = "No Transactions were performed for the given days or date range."
        End If
        hashWebIdMapping.Clear()
        hashWebIdMapping = Nothing
        Exit Sub
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSPChangeLogItemsInformation", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub


    ''' <summary>
    ''' Writes one row for oSPList from odtData, the result of the bIsGetLastModifiedByUser query. A
    ''' list with no events still gets a row carrying only its web and list columns, and it sets the
    ''' unavailable message.
    ''' </summary>
    Private Sub GetMaxAndMinEventTimeOfList(ByVal oSite As SPWeb, ByVal oSPList As SPList, ByVal odtData As DataTable)

        On Error GoTo HandleException
        Dim nMaxCount As Integer = 0
        If ProgressReport() Then
            Exit Sub
        End If
        Dim oDtListsFound As DataRow()

        ' Filters to this list and sorts by eventtime ascending. Element 0 is then the earliest
        ' event and the last element the newest, which AddListActivityDetailsToDataRow relies on.
        oDtListsFound = odtData.Select("listid='" & oSPList.ID.ToString & "'", "eventtime asc")

        If Not oDtListsFound Is Nothing Then
            nMaxCount = oDtListsFound.Length
            Dim oData As DataRow


            oData = _reportTable.NewRow()
            oData.Item("web URL") = oSite.Url
            oData.Item("web Title") = oSite.Title
            oData.Item("list URL") = oSPList.RootFolder.Url
            oData.Item("list name") = oSPList.Title
            If nMaxCount > 0 Then
                AddListActivityDetailsToDataRow(oData, oDtListsFound)
                Pelvera.PELMEDOR.Common.ListActivityAndTransactionReportUnavailableDescription = ""
            Else
                Pelvera.PELMEDOR.Common.ListActivityAndTransactionReportUnavailableDescription = "No Transactions were performed for the given days or date range."
            End If

            _reportTable.Rows.Add(oData)
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            oData = Nothing
            oDtListsFound = Nothing
            nMaxCount = 0
        End If
        Exit Sub
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetMaxAndMinEventTimeOfList", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Expects rows sorted by eventtime ascending. The First Activity columns come from index 0 and
    ''' the Last Activity columns from the final index. The first user name is written only when it
    ''' is non-empty, and nothing is written for an empty array.
    ''' </summary>
    Private Sub AddListActivityDetailsToDataRow(ByRef odata As DataRow, ByRef ogDtEventTimeOfList As DataRow())
        'to Add Activity Details 
        'Min date
        'Minitems count
        'Max Date
        'Maxitems count          
        On Error GoTo HandleException
        Dim nMaxCount As Integer = 0
        nMaxCount = ogDtEventTimeOfList.Length


        If nMaxCount > 0 Then

            Dim TransactionDate As DateTime
            Dim Sname As String = ""
            Dim eventType As String = ""
            Dim Transactionitemname As String = ""
            Dim TransactionItemURL As String = ""
            Dim UserName As String = ""
            'Minimum Items count details
            Transactionitemname = ogDtEventTimeOfList(0)("ItemName")
            TransactionItemURL = ogDtEventTimeOfList(0)("ItemFullUrl")
            UserName = ogDtEventTimeOfList(0)("modifiedby")
            TransactionDate = ogDtEventTimeOfList(0)("eventtime")
            eventType = ogDtEventTimeOfList(0)("eventtype")
            odata.Item("First Activity - Item Name") = Transactionitemname
            odata.Item("First Activity - Item Url") = TransactionItemURL
            odata.Item("First Activity Date") = TransactionDate.ToLocalTime
            If Not String.IsNullOrEmpty(UserName) Then
                odata.Item("First Activity - User Name") = UserName
            End If
            Sname = GetTypeOfTransaction(eventType)
            odata.Item("First Activity - Transaction") = Sname

            ' With a single event the first and last activity are the same, so the values already
            ' read are reused.
            If nMaxCount = 1 Then
                odata.Item("Last Activity - Item Name") = Transactionitemname
                odata.Item("Last Activity - Item Url") = TransactionItemURL
                odata.Item("Last Activity Date") = TransactionDate.ToLocalTime
                If Not String.IsNullOrEmpty(UserName) Then
                    odata.Item("Last Activity - User Name") = UserName
                End If
                odata.Item("Last Activity - Transaction") = Sname

            Else

                Dim tempSname As String = ""

                'Maximum Items count details
                odata.Item("Last Activity - Item Name") = ogDtEventTimeOfList(nMaxCount - 1)("ItemName")
                odata.Item("Last Activity - Item Url") = ogDtEventTimeOfList(nMaxCount - 1)("ItemFullUrl")
                odata.Item("Last Activity Date") = Pelvera.PELMEDOR.Common.FormatDateTime(ogDtEventTimeOfList(nMaxCount - 1)("eventtime")).ToLocalTime
                odata.Item("Last Activity - User Name") = ogDtEventTimeOfList(nMaxCount - 1)("modifiedby")
                tempSname = ogDtEventTimeOfList(nMaxCount - 1)("eventtype")
                Sname = ""
                Sname = GetTypeOfTransaction(tempSname)
                If Not String.IsNullOrEmpty(Sname) Then
                    odata.Item("Last Activity - Transaction") = Sname
                End If
            End If
        End If

        Exit Sub
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddListActivityDetailsToDataRow", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Runs the list-activity query once for the whole scope. Mode 3 then builds a single row for
    ''' _list, even when it has no events. Other modes count the lists and pass the full result
    ''' table to EnumerateListIds with its row-writing flag set, so the lists are matched against
    ''' it.
    ''' </summary>
    Private Sub GetListActivityInformation1(ByVal nFilter As ChangeKind)
        'Query for the SPChangeLoglistvise
        'to get minevent time of the list 
        'Then sort the data with respect to listid

        On Error Resume Next
        Dim SQLSelect As String = ""
        Dim DataTableForSPListActivityReport As DataTable = New DataTable
        Dim nCount As Integer = 0
        Dim nMaxCount As Integer = 0
        _totalItems = 0
        _percentComplete = 0
        _completedWebs = 0
        SQLSelect = BuildQuery(ChangeKind.LastModified, True)
        DataTableForSPListActivityReport = QueryContentDatabases(_web, SQLSelect, "")
        If _scopeMode = 3 Then

            Dim dRow As DataRow = _reportTable.NewRow()
            dRow.Item("web URL") = _web.Url
            dRow.Item("web Title") = _web.Title
            dRow.Item("list URL") = _list.RootFolder.Url
            dRow.Item("list name") = _list.Title
            Dim oDtListsFound As DataRow()

            ' Same filter and ascending sort as in GetMaxAndMinEventTimeOfList, so index 0 holds
            ' the earliest event.
            oDtListsFound = DataTableForSPListActivityReport.Select("listid='" & _list.ID.ToString & "'", "eventtime asc")
            nMaxCount = oDtListsFound.Length

            If nMaxCount > 0 Then
                AddListActivityDetailsToDataRow(dRow, oDtListsFound)
            End If
            _reportTable.Rows.Add(dRow)
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            dRow = Nothing
            oDtListsFound = Nothing

        Else

            Dim nTotalListCount As Integer = 0

            ' GetListCount adds into nTotalListCount by reference, starting from zero.
            GetListCount(_web, nTotalListCount)

            EnumerateListIds(_web, _web.Lists, "", True, DataTableForSPListActivityReport, False, 0)

        End If
        DataTableForSPListActivityReport = Nothing
        Exit Sub
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListActivityInformation1", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Compares the event code as a string and returns a label. Any code not listed becomes "Other
    ''' Events", so the result is never empty.
    ''' </summary>
    Private Function GetTypeOfTransaction(ByVal nEventType As String) As String

        On Error GoTo HandleException
        Dim sName As String = ""
        If nEventType = "4097" Then
            sName = "Item Added"
        ElseIf nEventType = "8194" Then
            sName = "Item Modified"
        ElseIf nEventType = "16388" Then
            sName = "Item Deleted"
        ElseIf nEventType = "131081" Then
            sName = "Item Restored"
        ElseIf nEventType = "32768" Then
            sName = "Item Renamed"
        Else
            sName = "Other Events"
        End If
        GetTypeOfTransaction = sName
        Exit Function
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetTypeOfTransaction()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Adds to nCount by reference. When templates are filtered, counting goes to EnumerateListIds
    ''' with its counting flag set. Otherwise every list of osite is added, and in mode 1 each
    ''' subweb recursively: a web with 5 lists and subwebs of 3 and 4 gives 12 in mode 1 and 5 in
    ''' other modes.
    ''' </summary>
    Private Sub GetListCount(ByVal osite As SPWeb, ByRef nCount As Integer)
        'to get total counts of the list
        On Error GoTo HandleException

        If Not _listTemplateNames = "All" Then

            EnumerateListIds(osite, osite.Lists, "", False, Nothing, True, nCount)
        Else

            nCount = nCount + osite.Lists.Count
            If _scopeMode = 1 Then
                If osite.Webs.Count > 0 Then
                    ' Each SPWeb from the Webs enumeration is opened for this loop, so it is
                    ' disposed once its subtree has been counted.
                    For Each subsite As SPWeb In osite.Webs
                        GetListCount(subsite, nCount)
                        subsite.Dispose()
                    Next

                End If
            End If
        End If

        Exit Sub
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListCount", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' WebID holds the site collection id and sWebId the web id. Results are cached in hashMap
    ''' under the web id as "url|title". On a hit the entry is split on '|'. If the web cannot be
    ''' opened, nothing is cached and sUrl and sTitle keep their previous values.
    ''' </summary>
    Private Sub GetWebUrlAndTitleFromGUID(ByVal WebID As String, ByVal sWebId As String, ByRef hashMap As Hashtable, ByRef sUrl As String, ByRef sTitle As String)

        'To get the Weburl and WebTitle From the WebGUID
        On Error GoTo HandleException
        Dim oCurrentWeb As SPWeb
        Dim oCurrentSite As SPSite = Nothing
        Dim sSplit As String = ""
        Dim arrWebGUIDArray() As String
        Dim guWebGUID As Guid = Nothing
        Dim guSiteID As Guid = Nothing

        If Not String.IsNullOrEmpty(sWebId) Then
            If Not hashMap.ContainsKey(sWebId) Then
                guWebGUID = New Guid(sWebId)
                guSiteID = New Guid(WebID)

                ' A new SPSite is opened only on the first row for each web and disposed below
                ' together with the web. Later rows for that web read the cache.
                oCurrentSite = New SPSite(guSiteID)
                oCurrentWeb = oCurrentSite.OpenWeb(guWebGUID)

                If Not oCurrentWeb Is Nothing Then
                    sUrl = oCurrentWeb.Url
                    sTitle = oCurrentWeb.Title
                    sSplit = sUrl + "|" + sTitle
                    hashMap.Add(sWebId, sSplit)
                    oCurrentWeb.Dispose()
                End If
                If Not oCurrentSite Is Nothing Then
                    oCurrentSite.Dispose()
                End If
                sSplit = ""
                guWebGUID = Nothing
                guSiteID = Nothing
                oCurrentWeb = Nothing

            Else
                sSplit = CStr(hashMap.Item(sWebId))

                arrWebGUIDArray = sSplit.Split("|"c)
                If Not arrWebGUIDArray Is Nothing Then
                    If arrWebGUIDArray.Length > 0 Then
                        sUrl = arrWebGUIDArray(0)
                        sTitle = arrWebGUIDArray(1)
                        arrWebGUIDArray = Nothing
                    End If
                End If
                sSplit = ""
            End If

            sWebId = ""
            WebID = ""
        End If
        Exit Sub
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebUrlAndTitleFromGUID()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds an OR chain of WebID tests for oWeb and all its descendants, which BuildQuery wraps
    ''' in parentheses. A root r with one subweb s gives "ec.WebID='r' OR  ec.WebID='s' ". The
    ''' trailing OR is removed after trimming.
    ''' </summary>
    Private Function GetSiteGUIDs(ByVal oWeb As SPWeb) As String
        Dim sSiteGUIDs As String = ""
        On Error GoTo HandleException
        If Not oWeb Is Nothing Then
            sSiteGUIDs = sSiteGUIDs & " ec.WebID='" & oWeb.ID.ToString & "' OR "
            If oWeb.Webs.Count > 0 Then
                sSiteGUIDs = GetSubSitesGUID(oWeb, sSiteGUIDs)
            End If
            sSiteGUIDs = Trim(sSiteGUIDs)
            If sSiteGUIDs.StartsWith(",") Then
                sSiteGUIDs.Remove(0, 1)
            End If
            If sSiteGUIDs.EndsWith("OR") Then
                sSiteGUIDs = sSiteGUIDs.Remove(sSiteGUIDs.Length - 2, 2)
            End If
            oWeb = Nothing
        End If
        Return sSiteGUIDs
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteGUIDs()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Walks subwebs depth first, appending one WebID test per web and trimming after each append,
    ''' so the returned chain ends in "OR" for the caller to strip. Each subweb is disposed after
    ''' its own children have been visited.
    ''' </summary>
    Private Function GetSubSitesGUID(ByVal oWeb As SPWeb, ByVal sGUIDs As String) As String
        Dim oWebs As SPWebCollection = Nothing
        On Error GoTo HandleException
        oWebs = oWeb.Webs
        If Not oWebs Is Nothing Then
            If oWebs.Count > 0 Then
                For Each oSubWeb As SPWeb In oWebs
                    If Not oSubWeb Is Nothing Then
                        sGUIDs = sGUIDs & " ec.WebID='" & oSubWeb.ID.ToString & "' OR "
                        sGUIDs = Trim(sGUIDs)
                        If oSubWeb.Webs.Count > 0 Then
                            sGUIDs = GetSubSitesGUID(oSubWeb, sGUIDs)
                        End If
                        oSubWeb.Dispose()
                    End If
                Next
            End If
            oWebs = Nothing
        End If
        sGUIDs = Trim(sGUIDs)
        Return sGUIDs
HandleException:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSubSitesGUID()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

#End Region
End Class
