' Adds one row to the shared report table for each audit entry recorded against a single
' SharePoint list within a chosen date range. The flow is: work out the range (writing it to the
' shared Common start and end dates for every option except "Last N Days"), query the list's audit
' log, build a helper lookup table, then turn each matching entry into a row. Errors never stop
' the run, because each stage clears Err, runs, then logs Err.Number under a stage label. The
' report name picks one of three modes: created, deleted, or anything else treated as updated.
' Each accepted row is saved through _reportAdapter as soon as it is added.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Xml
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter


    ''' <summary>
    ''' Returns nothing. Results go into _reportTable and the counters _entryCount and
    ''' _processedCount. strReportName is compared exactly: "Audit Created Items" and "Audit Deleted
    ''' Items" are special, and every other value gets the updated-item handling. Nothing happens if
    ''' oBasicSPWeb or loopList is Nothing.
    ''' </summary>
    Public Sub FillAuditReport(ByVal oBasicSPWeb As SPWeb, ByVal loopList As SPList, ByVal AuditEventType As SPAuditEventType, ByVal strReportName As String)

        ' Under Resume Next a failing statement is skipped and the next one runs, leaving its
        ' target at whatever value it had. That is why each stage starts with Err.Clear and ends
        ' with an Err.Number check: the check only reports what failed since that clear.
        On Error Resume Next

        Dim AuditReportInfo As SPAuditEntryCollection = Nothing
        Dim objAuditEntry As SPAuditEntry = Nothing
        Dim fAudit As SPAudit = Nothing
        Dim intVersionNor As Integer
        Dim ReportEndDate As DateTime
        Dim ReportStartDate As DateTime
        Dim oSiteUsers As SPUserCollection = Nothing
        Dim auditQuery As SPAuditQuery = Nothing
        Dim xmlCurrentVersionUpdate As New XmlDocument
        Dim entryPath As String

        Dim oFolder As SPFolder

        intVersionNor = 0

        If Not oBasicSPWeb Is Nothing Then

            If Not loopList Is Nothing Then

                Err.Clear()
                oSiteUsers = oBasicSPWeb.SiteUsers

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Users", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                End If

                Err.Clear()
                ' Example for "Last N Days": with _reportDays = 7 and a run at 10:00, the range is
                ' 10:00 seven days ago up to now. Common.ReportDays replaces _reportDays only when
                ' there is no marquee text and Common flags the day count as changed.
                If _dateRangeOption = "Last N Days" Then
                    If String.IsNullOrEmpty(_marqueeText) Then
                        If Common.IsReportDaysDateRangeChanged = True Then
                            _reportDays = Common.ReportDays
                        End If
                    End If
                    ReportStartDate = Now.AddDays(-_reportDays)
                    ReportEndDate = Now
                Else
                    ' Each of these options writes the shared Common.ReportStartDate and
                    ' ReportEndDate, so other readers of Common see this range. An option matching
                    ' none of the branches reuses whatever range Common already held.
                    If _dateRangeOption = "Today" Then
                        Common.ReportStartDate = DateTime.Now.Date
                        ' The end is one second before the next midnight, so "Today" covers
                        ' 00:00:00 through 23:59:59 of the current date.
                        Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
                    ElseIf _dateRangeOption = "Yesterday" Then
                        Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
                        Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
                    ElseIf _dateRangeOption = "This Week" Then
                        Common.ReportStartDate = Now.Date
                        ' Steps back a day at a time until the weekday matches the current
                        ' culture's first day of the week. With Sunday as the first day, a
                        ' Thursday steps back four days, and the range runs from that Sunday at
                        ' midnight to now.
                        Do While Common.ReportStartDate.DayOfWeek <> Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                        Loop
                        Common.ReportEndDate = DateTime.Now
                    ElseIf _dateRangeOption = "Last Week" Then
                        Common.ReportStartDate = Now.Date
                        Do While Common.ReportStartDate.DayOfWeek <> Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                        Loop
                        ' Example: on a Wednesday with Sunday first, the loop lands on this Sunday
                        ' and this step moves it to the previous Sunday. The end is that Sunday
                        ' plus seven days minus one second, which is Saturday 23:59:59.
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                        Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                        Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
                    ElseIf _dateRangeOption = "Custom" Then
                        Common.ReportStartDate = _customStartDate
                        Common.ReportEndDate = _customEndDate
                    End If
                    ReportStartDate = Common.ReportStartDate
                    ReportEndDate = Common.ReportEndDate
                End If

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Start Date " & _reportDays, CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                End If

                Err.Clear()
                ' The audit object comes from the list, but the query below is built on the site
                ' collection. The RestrictToList call narrows the query back to this list.
                fAudit = loopList.Audit
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Info", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                Else
                    auditQuery = New SPAuditQuery(oBasicSPWeb.Site)
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Query", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                    ElseIf Not (auditQuery Is Nothing) Then

                        CommonFunctions.GetAuditAvailableData(oBasicSPWeb)

                        auditQuery.AddEventRestriction(AuditEventType)
                        auditQuery.RestrictToList(loopList)

                        auditQuery.SetRangeStart(ReportStartDate)
                        auditQuery.SetRangeEnd(ReportEndDate)

                        ' Err is not cleared between the query construction and this check. This
                        ' one check therefore covers GetAuditAvailableData, the event and list
                        ' restrictions, and both range calls.
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Audit Query filter values", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                        Else
                            If Not (fAudit Is Nothing) Then
                                AuditReportInfo = fAudit.GetEntries(auditQuery)
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Entries", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                Else
                                    If Not (AuditReportInfo Is Nothing) Then
                                        ' _entryCount is the total returned by the query, before
                                        ' the path filter below. It can therefore exceed the
                                        ' number of rows actually processed.
                                        _entryCount = AuditReportInfo.Count
                                        ' The marquee call is made only when marquee text is set,
                                        ' once the entry count is known.
                                        If Not String.IsNullOrEmpty(_marqueeText) Then
                                            TaskRunnerEvents.OnTaskRunnerMarquee(False)
                                        End If

                                        ' Exactly one lookup table is built. The created-items
                                        ' table (with URLs) serves the created mode. The other
                                        ' table serves every other mode, including the GUID
                                        ' fallback further down.
                                        Dim dtNewlyAddedItemsRecords As DataTable = Nothing
                                        If strReportName = "Audit Created Items" Then
                                            dtNewlyAddedItemsRecords = BuildAuditRowsWithUrl(oBasicSPWeb, loopList)
                                        End If

                                        Dim dtUpdatedItemsRecords As DataTable = Nothing
                                        If strReportName <> "Audit Created Items" Then
                                            dtUpdatedItemsRecords = BuildAuditRows(oBasicSPWeb, loopList)
                                        End If
                                        Dim statusShown As Boolean = False
                                        ' objAuditEntry is declared at method level, so after the
                                        ' loop it still refers to the last entry visited.
                                        For Each objAuditEntry In AuditReportInfo
                                            entryPath = "/" & objAuditEntry.DocLocation
                                            ' Keeps only entries located inside the list's root
                                            ' folder. Example: with root "/sites/hr/Docs",
                                            ' DocLocation "sites/hr/Docs/a.docx" becomes
                                            ' "/sites/hr/Docs/a.docx" and matches, ignoring case.
                                            ' An entry whose location is exactly the root folder
                                            ' has no trailing slash and is skipped.
                                            If entryPath.StartsWith(loopList.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then
                                                ' Cancellation is checked only for entries that pass
                                                ' the path filter, and it ends the whole loop. Rows
                                                ' already added and saved stay in the table.
                                                If ShouldCancelCollection() Then
                                                    Exit For
                                                End If
                                                _processedCount = _processedCount + 1

                                                ' Keeps the total at no less than 1 once an entry is
                                                ' being processed, even if the query reported zero.
                                                If _entryCount = 0 Then
                                                    _entryCount = 1
                                                End If

                                                Dim dtAuditReportRecordset As DataRow = _reportTable.NewRow()

                                                If strReportName = "Audit Created Items" Then
                                                    dtAuditReportRecordset("Action") = "Created"
                                                ElseIf strReportName = "Audit Deleted Items" Then
                                                    dtAuditReportRecordset("Action") = "Deleted"
                                                Else
                                                    dtAuditReportRecordset("Action") = "Updated"
                                                End If
                                                intVersionNor = intVersionNor + 1
                                                ' In created mode, the web, list, time, user and URL
                                                ' columns are filled only for entries whose item
                                                ' type is List. Entries of other types leave those
                                                ' columns empty, which can keep the row from being
                                                ' added by the first-column check below.
                                                If strReportName = "Audit Created Items" Then
                                                    If objAuditEntry.ItemType = SPAuditItemType.List Then
                                                        dtAuditReportRecordset("Web URL") = oBasicSPWeb.Url
                                                        dtAuditReportRecordset("Web Title") = oBasicSPWeb.Title
                                                        dtAuditReportRecordset("List Name") = loopList.Title
                                                    End If
                                                End If
                                                If strReportName <> "Audit Created Items" Then
                                                    dtAuditReportRecordset("Web URL") = oBasicSPWeb.Url
                                                    dtAuditReportRecordset("Web Title") = oBasicSPWeb.Title
                                                    dtAuditReportRecordset("List Name") = loopList.Title
                                                End If


                                                Err.Clear()
                                                If strReportName = "Audit Created Items" Then
                                                    If objAuditEntry.ItemType = SPAuditItemType.List Then
                                                        ' Audit times are stored in UTC. They are shown in
                                                        ' the web's regional time zone.
                                                        dtAuditReportRecordset("Occurred") = oBasicSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                                                    End If
                                                End If

                                                If strReportName <> "Audit Created Items" Then
                                                    dtAuditReportRecordset("Occurred") = oBasicSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                                                End If

                                                If Err.Number <> 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Time", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                                End If

                                                Err.Clear()

                                                If strReportName <> "Audit Created Items" Then
                                                    ' The user ID is passed as a string and resolved
                                                    ' against the site users read at the start. If that
                                                    ' read failed, oSiteUsers is Nothing here.
                                                    dtAuditReportRecordset("Performed By") = CommonFunctions2.GetUserById(oSiteUsers, CStr(objAuditEntry.UserId))
                                                End If

                                                If strReportName = "Audit Created Items" And objAuditEntry.ItemType = SPAuditItemType.List Then
                                                    dtAuditReportRecordset("Performed By") = CommonFunctions2.GetUserById(oSiteUsers, CStr(objAuditEntry.UserId))
                                                End If

                                                If Err.Number <> 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get User using UserID", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                                End If

                                                If strReportName <> "Audit Created Items" Then
                                                    dtAuditReportRecordset("Item URL") = objAuditEntry.DocLocation
                                                ElseIf (strReportName = "Audit Created Items") And (objAuditEntry.ItemType = SPAuditItemType.List) Then
                                                    dtAuditReportRecordset("Item URL") = objAuditEntry.DocLocation
                                                End If

                                                ' iName records the name chosen for this entry. "NA"
                                                ' later triggers the GUID lookup, and an empty
                                                ' string triggers the list-title fallbacks.
                                                Dim iName As String = ""

                                                ' This local time is the key for the Occurred
                                                ' lookups below. It is matched as text in the form
                                                ' DateTime.ToString gives under the current culture,
                                                ' so a lookup row matches only if its Occurred value
                                                ' compares equal to that text.
                                                Dim iTime As DateTime = oBasicSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)

                                                Dim iGUID As Guid = objAuditEntry.ItemId

                                                ' Updated mode only. The item name is resolved per
                                                ' item type, and types not listed in the Select
                                                ' leave both Item Type and Item Name unset.
                                                If strReportName <> "Audit Deleted Items" And strReportName <> "Audit Created Items" Then
                                                    Select Case objAuditEntry.ItemType
                                                        Case SPAuditItemType.Document
                                                            dtAuditReportRecordset("Item Type") = "Document"
                                                            ' GetItemByUniqueId may fail or return Nothing under
                                                            ' Resume Next. Comparing the returned UniqueId with
                                                            ' the entry's ItemId as strings confirms the match,
                                                            ' and any miss yields "NA".
                                                            Dim itemDocument As SPListItem = loopList.GetItemByUniqueId(iGUID)
                                                            If Not (itemDocument Is Nothing) Then
                                                                If (iGUID.ToString = itemDocument.UniqueId.ToString) Then
                                                                    dtAuditReportRecordset("Item Name") = itemDocument.Name
                                                                    iName = itemDocument.Name
                                                                Else
                                                                    dtAuditReportRecordset("Item Name") = "NA"
                                                                    iName = "NA"
                                                                End If
                                                            Else
                                                                dtAuditReportRecordset("Item Name") = "NA"
                                                                iName = "NA"
                                                            End If
                                                        Case SPAuditItemType.Folder
                                                            dtAuditReportRecordset("Item Type") = "Folder"
                                                            ' Folders are looked up on the web, not the list, by
                                                            ' the entry's ItemId. A Nothing result or a
                                                            ' different UniqueId gives "NA".
                                                            oFolder = oBasicSPWeb.GetFolder(iGUID)
                                                            If Not (oFolder Is Nothing) Then
                                                                If (oFolder.UniqueId.ToString = iGUID.ToString) Then
                                                                    dtAuditReportRecordset("Item Name") = oFolder.Name
                                                                    iName = oFolder.Name
                                                                Else
                                                                    dtAuditReportRecordset("Item Name") = "NA"
                                                                    iName = "NA"
                                                                End If
                                                            Else
                                                                dtAuditReportRecordset("Item Name") = "NA"
                                                                iName = "NA"
                                                            End If
                                                        Case SPAuditItemType.List
                                                            dtAuditReportRecordset("Item Type") = "List"
                                                            ' Takes the first lookup row whose Occurred matches
                                                            ' this entry's local time. When none matches, iName
                                                            ' stays empty and the list title is used instead.
                                                            Dim auditList1() As DataRow = dtUpdatedItemsRecords.Select("Occurred='" & iTime.ToString & "'")

                                                            If Not (auditList1 Is Nothing) And auditList1.Length > 0 Then
                                                                Dim dr As DataRow = auditList1(0)
                                                                dtAuditReportRecordset("Item Name") = dr("ItemName")
                                                                iName = dr("ItemName")
                                                            End If
                                                            If iName = "" Then
                                                                dtAuditReportRecordset("Item Name") = loopList.Title
                                                                iName = loopList.Title
                                                            End If
                                                        Case SPAuditItemType.ListItem
                                                            dtAuditReportRecordset("Item Type") = "ListItem"
                                                            Dim ListitemLoop1 As SPListItem = loopList.GetItemByUniqueId(iGUID)
                                                            If Not (ListitemLoop1 Is Nothing) Then
                                                                If (iGUID.ToString = ListitemLoop1.UniqueId.ToString) Then
                                                                    dtAuditReportRecordset("Item Name") = ListitemLoop1.Name
                                                                    iName = ListitemLoop1.Name
                                                                Else
                                                                    dtAuditReportRecordset("Item Name") = "NA"
                                                                    iName = "NA"
                                                                End If
                                                            Else
                                                                dtAuditReportRecordset("Item Name") = "NA"
                                                                iName = "NA"
                                                            End If
                                                        ' The placeholder text is replaced by the title of
                                                        ' the web opened from the entry's SiteId. If opening
                                                        ' fails under Resume Next, the title assignment
                                                        ' fails too and the placeholder remains. Both
                                                        ' objects are disposed because they were created
                                                        ' here.
                                                        Case SPAuditItemType.Site
                                                            dtAuditReportRecordset("Item Type") = "Site"
                                                            dtAuditReportRecordset("Item Name") = "siteCollection"
                                                            Dim entrySiteId As Guid
                                                            Dim entrySite As SPSite
                                                            Dim entryWeb As SPWeb
                                                            entrySiteId = objAuditEntry.SiteId
                                                            entrySite = New SPSite(entrySiteId)
                                                            entryWeb = entrySite.OpenWeb
                                                            dtAuditReportRecordset("Item Name") = entryWeb.Title
                                                            entryWeb.Dispose()
                                                            entrySite.Dispose()
                                                        ' Web entries open a web from SiteId the same way as
                                                        ' Site entries. They therefore get the same title as
                                                        ' a Site entry in that site collection, with
                                                        ' "WebSite" kept only if opening fails.
                                                        Case SPAuditItemType.Web
                                                            dtAuditReportRecordset("Item Type") = "Web"
                                                            dtAuditReportRecordset("Item Name") = "WebSite"
                                                            Dim entrySiteId As Guid
                                                            Dim entrySite As SPSite
                                                            Dim entryWeb As SPWeb
                                                            entrySiteId = objAuditEntry.SiteId
                                                            entrySite = New SPSite(entrySiteId)
                                                            entryWeb = entrySite.OpenWeb
                                                            dtAuditReportRecordset("Item Name") = entryWeb.Title
                                                            entryWeb.Dispose()
                                                            entrySite.Dispose()
                                                    End Select
                                                ElseIf strReportName = "Audit Created Items" Then
                                                    ' Created mode handles only List-type entries. Any
                                                    ' other type gets no Item Type or Item Name here.
                                                    If objAuditEntry.ItemType = SPAuditItemType.List Then
                                                        dtAuditReportRecordset("Item Type") = "List"
                                                        Dim xml As New XmlDocument
                                                        ' Wrapping EventData in one root element lets a
                                                        ' fragment with several top-level elements parse as
                                                        ' a single document. A parse failure is logged, and
                                                        ' processing continues.
                                                        xml.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")
                                                        If Err.Number <> 0 Then
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document-CurrentVersionUpdate", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                                        End If
                                                        Dim strCurrentItemPreviousInfo As String
                                                        If Not (xml Is Nothing) Then
                                                            strCurrentItemPreviousInfo = xml.InnerText
                                                        End If

                                                        ' Finds the created-item lookup row recorded at the
                                                        ' same local time. With no match, Item Name and Item
                                                        ' URL stay unset in this branch.
                                                        Dim auditList() As DataRow = dtNewlyAddedItemsRecords.Select("Occurred='" & iTime.ToString & "'")

                                                        If Not (auditList Is Nothing) And auditList.Length > 0 Then
                                                            Dim dr As DataRow = auditList(0)
                                                            Dim strItemName As String
                                                            Dim storedItemName As String
                                                            Dim storedItemGuid As Guid
                                                            Dim blnValueFound As Boolean = False
                                                            strItemName = dr("ItemName")
                                                            storedItemName = dr("ItemName")
                                                            iName = dr("ItemName")
                                                            storedItemGuid = CType(dr("GUID"), Guid)
                                                            Err.Clear()
                                                            ' A name containing "_.000" is treated as starting
                                                            ' with an item ID. For example, "12_.000" parses to
                                                            ' 12 and the list item with that ID supplies the
                                                            ' name. Text before the first underscore that is not
                                                            ' an integer raises an error, which is logged below.
                                                            If strItemName.Contains("_.000") Then
                                                                Dim itemId As Integer = Integer.Parse(strItemName.Substring(0, strItemName.IndexOf("_")))
                                                                Dim newlyPostedItem As SPListItem = loopList.GetItemById(itemId)
                                                                ' If parsing the ID or fetching the item fails, the
                                                                ' error is logged and the name from the lookup row is kept.
                                                                If Err.Number <> 0 Then
                                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "Audit Created Items - " & strItemName & " - " & iGUID.ToString, CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                                                    strItemName = storedItemName
                                                                ElseIf Err.Number = 0 Then
                                                                    If Not (newlyPostedItem Is Nothing) Then
                                                                        strItemName = newlyPostedItem.Name
                                                                    End If
                                                                End If
                                                            End If
                                                            Err.Clear()
                                                            ' An empty or single-space name from the fetched
                                                            ' item falls back to the name stored in the lookup
                                                            ' row.
                                                            If strItemName = "" Or strItemName = " " Then
                                                                strItemName = storedItemName
                                                            End If
                                                            dtAuditReportRecordset("Item Name") = strItemName
                                                            iName = dtAuditReportRecordset("Item Name")
                                                            If iName = "" Then
                                                                dtAuditReportRecordset("Item Name") = loopList.Title
                                                                iName = loopList.Title
                                                            End If
                                                            ' In created mode, Item URL comes from the lookup
                                                            ' row. This replaces the DocLocation written earlier
                                                            ' for List entries.
                                                            dtAuditReportRecordset("Item URL") = dr("URL")
                                                        End If
                                                    End If
                                                Else
                                                    ' Deleted mode does not try to resolve the item.
                                                    ' "NA" sends it to the GUID lookup below, and Item
                                                    ' Type is the enum member's name, such as
                                                    ' "ListItem".
                                                    iName = "NA"
                                                    dtAuditReportRecordset("Item Type") = System.Enum.GetName(GetType(SPAuditItemType), objAuditEntry.ItemType)
                                                End If
                                                ' Applies to deleted entries and to updated entries
                                                ' whose item could not be confirmed. The first
                                                ' lookup row whose GUID text equals the entry's
                                                ' ItemId supplies the name; with no match, Item Name
                                                ' keeps "NA" or stays unset.
                                                If iName = "NA" Then
                                                    Dim auditList1() As DataRow = dtUpdatedItemsRecords.Select("GUID='" & objAuditEntry.ItemId.ToString & "'")
                                                    If Not (auditList1 Is Nothing) And auditList1.Length > 0 Then
                                                        Dim dr As DataRow = auditList1(0)
                                                        dtAuditReportRecordset("Item Name") = dr("ItemName")
                                                        iName = dr("ItemName")
                                                    End If
                                                End If

                                                Err.Clear()
                                                If strReportName = "Audit Created Items" And objAuditEntry.ItemType = SPAuditItemType.List Then

                                                    ' An unset Item Name is DBNull, and DBNull renders
                                                    ' as an empty string here. A created List entry with
                                                    ' no matching lookup row therefore gets the list
                                                    ' title.
                                                    If dtAuditReportRecordset("Item Name").ToString = "" Then
                                                        dtAuditReportRecordset("Item Name") = loopList.Title
                                                    End If

                                                End If


                                                Dim IsAuditItemValueUpdated As Boolean = False

                                                ' A row is added only when its first column is
                                                ' non-empty; a DBNull first column renders as empty
                                                ' and the row is discarded. After adding, the whole
                                                ' table is pushed through _reportAdapter, so pending
                                                ' changes are saved after every accepted entry
                                                ' rather than once at the end.
                                                If Not dtAuditReportRecordset(0).ToString = "" Then
                                                    If Not (dtAuditReportRecordset Is Nothing) Then
                                                        _reportTable.Rows.Add(dtAuditReportRecordset)
                                                    End If

                                                    If Not (dtAuditReportRecordset Is Nothing) Then
                                                        dtAuditReportRecordset = Nothing
                                                    End If
                                                    'update the datatable to Record
                                                    If Not (_reportTable Is Nothing) Then
                                                        _reportAdapter.Update(_reportTable)
                                                    End If

                                                End If

                                                ' Progress is reported once per call, naming only
                                                ' the first entry that passed the path filter, with
                                                ' a value of 0.
                                                If statusShown = False Then
                                                    ReportProgress("Retrieving audit details for '" & objAuditEntry.DocLocation & "' in '" & loopList.Title & "'", 0)
                                                    statusShown = True

                                                End If

                                                ' Covers every step since the clear before the final
                                                ' Item Name check, including the adapter update and
                                                ' the progress report.
                                                If Err.Number <> 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                                End If
                                            End If
                                        Next

                                        ' Drops the local reference to the lookup table once all
                                        ' entries are processed.
                                        dtUpdatedItemsRecords = Nothing
                                    Else
                                        ' Reached when GetEntries raised no error yet returned
                                        ' Nothing. The logged error number is then 0.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Entries is nothing", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                                    End If
                                End If
                            Else
                                ' Reached when the list's audit object is Nothing even though
                                ' reading it raised no error.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Info is nothing", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                            End If
                        End If
                    Else
                        ' Reached when the query constructor returned Nothing without an error.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Query is nothing", CStr(Err.Number) & vbTab & Err.Description & vbTab & oBasicSPWeb.Url)
                    End If
                End If
            End If
        End If

        ' loopList is passed ByVal, so this clears only the local copy. The caller's reference to
        ' the list is unaffected.
        If Not (loopList Is Nothing) Then
            loopList = Nothing
        End If

    End Sub


End Class
