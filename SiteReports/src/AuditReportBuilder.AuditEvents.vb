' Builds SharePoint audit-log reports for lists. ExportAuditEvents turns the selected date option
' into a start and end time, queries the list's audit log for one event type in that range, and
' writes one report row per entry through _reportTable and _reportAdapter. ProcessWebAudit and
' ProcessCustomAuditEvents are the entry points: when _scopeMode is 3 they work on the single list
' in _list, otherwise they pass every list of _web to EnumerateLists2. BuildAuditTable pairs
' list-level and document-level audit entries that share a timestamp into a separate DataTable.
' Each loop checks IsTaskRunnerStopped so a stopped run ends early with partial output.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Private Variables"

    ''' <summary>
    ''' Holds the date option text; ExportAuditEvents compares it exactly against "Last N Days",
    ''' "Today", "Yesterday", "This Week", "Last Week" and "Custom".
    ''' </summary>
    Private _dateOption As String
#End Region

#Region "List"
    ''' <summary>
    ''' Returns only objectsDataTable, whose rows pair a list-level entry with a document entry that
    ''' has the same local occurrence string; tempDataTable is a scratch lookup of document entries.
    ''' Pairing depends on collection order, because a list entry can only match document rows
    ''' already added earlier in the loop.
    ''' </summary>
    Private Function BuildAuditTable(ByVal web As SPWeb, ByVal listObj As SPList, ByVal auditCollection As SPAuditEntryCollection) As DataTable

        Dim entry As SPAuditEntry = Nothing
        Dim tempDataTable As DataTable
        Dim objectsDataTable As DataTable
        Dim allUsers As SPUserCollection = Nothing

        'Initializing all objects before use
        objectsDataTable = New DataTable
        tempDataTable = New DataTable

        'Adding Columns
        tempDataTable.Columns.Add("Occurred")
        tempDataTable.Columns.Add("ItemName")
        tempDataTable.Columns.Add("GUID")
        tempDataTable.Columns.Add("URL")

        objectsDataTable.Columns.Add("Occurred")
        objectsDataTable.Columns.Add("ItemName")
        objectsDataTable.Columns.Add("GUID")
        objectsDataTable.Columns.Add("URL")

        For Each entry In auditCollection

            Dim dr() As DataRow
            Dim drNew As DataRow
            Dim dr1 As DataRow
            Dim temp As String
            Dim itemUrl As String
            Dim objectDataRow As DataRow

            ' DocLocation has no leading slash, so one is added to compare it with the
            ' server-relative root folder URL.
            itemUrl = "/" & entry.DocLocation
            ' Keeps entries at the root folder or below it. Example: root "/sites/a/Docs" and
            ' DocLocation "sites/a/Docs/x.docx" give "/sites/a/Docs/x.docx", which starts with
            ' "/sites/a/Docs/" and is kept. The added "/" stops "/sites/a/Docs2/y.docx" from
            ' matching.
            If itemUrl.StartsWith(listObj.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(itemUrl, listObj.RootFolder.ServerRelativeUrl, StringComparison.InvariantCultureIgnoreCase) Then

                ' Leaving the loop here returns the rows built so far.
                If IsTaskRunnerStopped() Then

                    Exit For

                End If

                ' Cleared per kept entry so the Err.Number checks below report only this entry's
                ' steps.
                Err.Clear()

                ' Converted to the web's regional time zone, so the string used for pairing is the
                ' local time the report shows.
                Dim occured As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)

                Dim itemGuid As Guid = entry.ItemId

                ' Only List and Document entries are handled; every other item type adds nothing
                ' to either table.
                Select Case entry.ItemType
                    Case SPAuditItemType.List
                        Dim xmlDoc = New XmlDocument
                        ' Wrapping EventData in one root element lets fragments with several
                        ' elements or plain text parse, and InnerText then joins all their text.
                        xmlDoc.LoadXml("<xml>" & entry.EventData & "</xml>")

                        If Err.Number <> 0 Then

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        End If

                        temp = xmlDoc.InnerText

                        ' An entry whose event data has no text adds no row.
                        If temp <> "" Then

                            ' Matches on the culture-formatted time string, the same form stored
                            ' for document rows.
                            dr = tempDataTable.Select("Occurred='" & occured.ToString() & "'")

                            If Not dr Is Nothing And dr.Length > 0 Then

                                drNew = objectsDataTable.NewRow

                                ' Every matching row writes the same three columns, so with
                                ' several matches the last one's URL, time and GUID are kept.
                                For Each dr1 In dr

                                    drNew("URL") = dr1("URL").ToString
                                    drNew("Occurred") = dr1("Occurred").ToString
                                    drNew("GUID") = dr1("GUID").ToString

                                Next

                                If (Err.Number <> 0) Then

                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                                End If

                                ' The item name comes from the list event's text rather than from
                                ' the matched document row.
                                drNew("ItemName") = temp

                                objectsDataTable.Rows.Add(drNew)

                                If Not drNew Is Nothing Then

                                    drNew = Nothing

                                End If

                            End If

                        End If

                    Case SPAuditItemType.Document

                        Dim xmlDoc = New System.Xml.XmlDocument

                        xmlDoc.LoadXml("<xml>" & entry.EventData & "</xml>")

                        If Err.Number <> 0 Then

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        End If

                        temp = xmlDoc.InnerText

                        ' Document entries only go into the scratch table and are not returned
                        ' themselves.
                        objectDataRow = tempDataTable.NewRow

                        objectDataRow("Occurred") = occured.ToString()
                        objectDataRow("ItemName") = temp
                        objectDataRow("URL") = entry.DocLocation.ToString
                        objectDataRow("GUID") = entry.ItemId
                        tempDataTable.Rows.Add(objectDataRow)

                        If Not objectDataRow Is Nothing Then

                            objectDataRow = Nothing

                        End If

                End Select

                If (Err.Number <> 0) Then

                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                End If

            End If

        Next

        Return objectsDataTable

    End Function

#End Region

    ''' <summary>
    ''' The listEvent argument is not read by this method. Each audit entry is written to the
    ''' database as soon as its row is built rather than collected first.
    ''' </summary>
    Public Sub ExportAuditEvents(ByVal web As SPWeb, ByVal listObj As SPList, ByVal auditEvent As SPAuditEventType, ByVal listEvent As String)

        Dim data As SPAudit = Nothing
        Dim entry As SPAuditEntry = Nothing
        Dim receptiveAuditEntry As SPAuditEntryCollection = Nothing
        Dim query As SPAuditQuery = Nothing
        Dim lngCounterTotal As Integer = 0
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim auditStartDate As DateTime
        Dim auditEndDate As DateTime
        Dim allUsers As SPUserCollection = Nothing

        ' With a missing web or list, nothing is queried or written.
        If web IsNot Nothing AndAlso listObj IsNot Nothing Then

            allUsers = web.SiteUsers

            If (Err.Number <> 0) Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Users", Err.Number & vbTab & Err.Description & vbTab & web.Url)

            End If

            Err.Clear()

            ' A zero day count clears the shared ReportDaysOptionSelected flag before any range is
            ' chosen.
            If _reportDays = 0 Then

                Common.ReportDaysOptionSelected = False

            End If

            'If Option Selected Date is last N Days
            If _dateOption = "Last N Days" Then

                ' When no marquee text is set and the shared day count changed, that count
                ' replaces _reportDays.
                If String.IsNullOrEmpty(_marqueeText) AndAlso Common.IsReportDaysDateRangeChanged Then

                    _reportDays = Common.ReportDays

                End If

                ' Rolling window ending now. Example: 7 days at 10:00 on the 15th gives 10:00 on
                ' the 8th up to now. This branch leaves Common.ReportStartDate and ReportEndDate
                ' unchanged.
                auditStartDate = Now.AddDays(-_reportDays)
                auditEndDate = Now

            Else
                ' Today and Yesterday cover midnight to 23:59:59 of that day; an unrecognised
                ' option leaves the shared dates as they were and uses them unchanged.
                If (_dateOption = "Today") Then

                    Common.ReportStartDate = DateTime.Now.Date
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                ElseIf (_dateOption = "Yesterday") Then

                    Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                ElseIf (_dateOption = "This Week") Then

                    Common.ReportStartDate = Now.Date
                    Dim fd As Object
                    fd = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek

                    ' Steps back one day at a time to the culture's first day of the week.
                    ' Example: first day Sunday and today Wednesday gives three steps back to
                    ' Sunday at midnight.
                    While (Common.ReportStartDate.DayOfWeek <> fd)

                        Common.ReportStartDate = (Common.ReportStartDate.AddDays(-1))

                    End While

                    Common.ReportEndDate = DateTime.Now

                ElseIf (_dateOption = "Last Week") Then

                    Common.ReportStartDate = Now.Date
                    Dim fd As Object
                    fd = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek

                    While (Common.ReportStartDate.DayOfWeek <> fd)

                        Common.ReportStartDate = (Common.ReportStartDate.AddDays(-1))

                    End While

                    ' Last Week starts one week before this week's first day and ends one second
                    ' before this week starts. Example: this week starting Sunday the 14th gives
                    ' the 7th 00:00:00 to the 13th 23:59:59.
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                    Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)

                ElseIf (_dateOption = "Custom") Then

                    Common.ReportStartDate = _customStartDate
                    Common.ReportEndDate = _customEndDate

                End If

                ' Every named option except Last N Days ends up in the shared Common dates, which
                ' are then copied to the query range.
                auditStartDate = Common.ReportStartDate
                auditEndDate = Common.ReportEndDate

            End If

            If (Err.Number <> 0) Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & web.Url)

            End If

            Err.Clear()

            data = listObj.Audit

            Err.Clear()

            If (Err.Number <> 0) Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)

            Else
                'Retrieves all the entries which matched with the query
                query = New SPAuditQuery(web.Site)

                If (Err.Number <> 0) Then

                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                Else
                    If query IsNot Nothing Then

                        CommonFunctions.GetAuditAvailableData(web)

                        ' Limits results to the one event type, this list and the computed range.
                        query.AddEventRestriction(auditEvent)
                        query.RestrictToList(listObj)
                        query.SetRangeStart(auditStartDate)
                        query.SetRangeEnd(auditEndDate)

                        If Err.Number <> 0 Then

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        Else
                            If Not data Is Nothing Then
                                ' Entries are read through the list's own audit object, with the
                                ' site-level query as filter.
                                receptiveAuditEntry = data.GetEntries(query)

                                If Not receptiveAuditEntry Is Nothing Then

                                    ' The marquee call happens once, before any entries are
                                    ' processed.
                                    If Not String.IsNullOrEmpty(_marqueeText) Then

                                        MarqueeRunner.OnTaskRunnerMarquee(False)

                                    End If

                                    ' Makes the progress message appear only for the first entry
                                    ' of each call.
                                    Dim listItemNotUpdated As Boolean

                                    listItemNotUpdated = False

                                    For Each entry In receptiveAuditEntry

                                        If IsTaskRunnerStopped() Then

                                            Exit For

                                        End If

                                        ' The same web, list and location columns are filled for
                                        ' every entry; only the item name depends on whether the
                                        ' item can still be loaded.
                                        Dim dRow As DataRow = _reportTable.NewRow

                                        dRow("Web URL") = web.Url
                                        dRow("Web Title") = web.Title
                                        dRow("List Name") = listObj.Title
                                        dRow("Item URL") = entry.DocLocation

                                        Dim uid As Guid
                                        Dim _item As SPListItem

                                        uid = entry.ItemId

                                        Try

                                            ' An item that no longer exists, for example after a
                                            ' delete event, makes this lookup fail and the catch
                                            ' writes "NA".
                                            _item = listObj.GetItemByUniqueId(uid)

                                            If (_item IsNot Nothing) Then

                                                If (uid.ToString() = _item.UniqueId.ToString()) Then

                                                    dRow("Item Name") = _item.Name

                                                ElseIf (Not xmlDoc Is Nothing) Then

                                                    dRow("Item Name") = xmlDoc.InnerText

                                                Else

                                                    dRow("Item Name") = "NA"

                                                End If

                                            ElseIf (Not xmlDoc Is Nothing) Then

                                                dRow("Item Name") = xmlDoc.InnerText


                                            Else

                                                dRow("Item Name") = "NA"

                                            End If

                                        Catch ex As Exception

                                            ' Any failure while resolving the item name gives "NA"
                                            ' and the row is still written.
                                            dRow("Item Name") = "NA"
                                        End Try
                                        dRow("Event Name") = entry.EventName
                                        dRow("Item Type") = entry.ItemType
                                        dRow("Event Data") = entry.EventData.ToString
                                        ' Stored in the web's local time zone, as in
                                        ' BuildAuditTable.
                                        dRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)
                                        ' Looked up in the web's SiteUsers collection read at the
                                        ' start; the raw ID is stored beside it in the next
                                        ' column.
                                        dRow("Performed By") = CommonFunctions2.GetUserByID2(allUsers, CStr(entry.UserId))
                                        dRow("Performed By ID") = entry.UserId

                                        If dRow IsNot Nothing Then

                                            _reportTable.Rows.Add(dRow)

                                        End If

                                        If Not dRow Is Nothing Then

                                            dRow = Nothing

                                        End If

                                        If Not _reportTable Is Nothing Then

                                            ' Each row is saved through the adapter and then
                                            ' cleared, so _reportTable holds at most one row
                                            ' between entries.
                                            _reportAdapter.Update(_reportTable)
                                            _reportTable.Rows.Clear()

                                        End If

                                        If Not listItemNotUpdated Then

                                            WriteProcessInformationForTaskRunner("Retrieving audit details for '" & entry.DocLocation & "' in '" & listObj.Title & "'", 0)

                                            listItemNotUpdated = True

                                        End If

                                    Next

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Sub

#Region "Get Receptive Logs Data"
    ''' <summary>
    ''' On Error Resume Next lets the run continue after any failure; Err is cleared before each
    ''' step so the following check reports only that step.
    ''' </summary>
    Private Sub ProcessWebAudit()
        On Error Resume Next

        Dim auditEvent As SPAuditEventType
        Dim lists As SPListCollection

        ' With _scopeMode 3, created, updated and deleted events are reported in that order for
        ' _list. If one name does not resolve, that type is logged and skipped and the next is
        ' still tried.
        If _scopeMode = 3 Then
            WriteProcessInformationForTaskRunner("Retrieving " & _reportLabel & " information for '" & _list.Title & "' in '" & _web.Title & "'", 0)

            Err.Clear()
            Dim itemSelected As String = "Audit Created Items"

            auditEvent = CommonFunctions2.AuditEventTypeFromName(itemSelected)

            If (Err.Number <> 0) Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)

            Else

                BuildAuditReport(_web, _list, auditEvent, "Audit Created Items")

            End If

            Err.Clear()
            itemSelected = "Audit Updated Items"
            auditEvent = CommonFunctions2.AuditEventTypeFromName(itemSelected)

            If Err.Number <> 0 Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)

            Else
                BuildAuditReport(_web, _list, auditEvent, "Audit Updated Items")

            End If

            Err.Clear()
            itemSelected = "Audit Deleted Items"
            auditEvent = CommonFunctions2.AuditEventTypeFromName(itemSelected)

            If Err.Number <> 0 Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)

            Else

                BuildAuditReport(_web, _list, auditEvent, "Audit Deleted Items")

            End If

        Else
            ' Any other scope hands every list of the web to EnumerateLists2.
            WriteProcessInformationForTaskRunner("Retrieving details for '" & _web.Title & "'", 0)
            lists = _web.Lists
            EnumerateLists2(_web, lists, Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Same dispatch as ProcessWebAudit, but for the single-list case it exports only the
    ''' custom-event type through ExportAuditEvents.
    ''' </summary>
    Private Sub ProcessCustomAuditEvents()
        On Error Resume Next

        WriteProcessInformationForTaskRunner("Working on '" & _siteUrl & "'", 0)

        Dim auditEvent As SPAuditEventType
        Dim lists As SPListCollection

        If _scopeMode = 3 Then

            Err.Clear()
            Dim itemSelected As String = "Audit Custom Events"

            auditEvent = CommonFunctions2.AuditEventTypeFromName(itemSelected)

            If (Err.Number <> 0) Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)

            Else
                ExportAuditEvents(_web, _list, auditEvent, "Audit Created Items")

            End If

        Else
            ' Any other scope again passes every list of the web to EnumerateLists2.
            lists = _web.Lists
            EnumerateLists2(_web, lists, Nothing, Nothing)
        End If

    End Sub


#End Region

End Class
