' Builds report tables of update events from a SharePoint list's audit log over a reporting
' window. BuildAuditRows queries the list's audit entries and has CollectListEntries turn the
' list-level entries into a name lookup keyed by local occurrence time. It then pairs each
' item-level entry with the list-level entry of the same formatted time to give it a display name.
' BuildAuditRowsWithUrl runs the same query setup but hands the entries to BuildAuditTable, whose
' table also has a URL column. All three run under On Error Resume Next, so a failing step is
' logged through ActiveErrorLogWriter and the caller still gets a table, possibly empty.
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.Logging.ErrorLog

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region "Document Library"
    ''' <summary>
    ''' Returns a table with Occurred, ItemName and GUID columns. If web or list is Nothing, or a
    ''' setup step fails, the table keeps its columns but has no rows. web and list are typed
    ''' Object, so their members are resolved at run time.
    ''' </summary>
    Private Function BuildAuditRows(ByVal web As Object, ByVal list As Object) As DataTable
        ' A failing statement is skipped rather than thrown. Each step clears Err before it runs
        ' and checks Err.Number after, to decide whether to log and whether to go deeper.
        On Error Resume Next
        Dim audit As SPAudit = Nothing
        Dim auditEntries As SPAuditEntryCollection = Nothing
        Dim auditEntry As SPAuditEntry = Nothing
        Dim auditQuery As SPAuditQuery = Nothing
        Dim resultTable As DataTable
        Dim siteUsers As SPUserCollection
        Dim xmlDocument As New System.Xml.XmlDocument
        siteUsers = Nothing
        resultTable = New DataTable
        ' The columns are added without a data type, so they hold strings; Occurred is stored as
        ' formatted text, which is why the Select filters below compare text.
        resultTable.Columns.Add("Occurred")
        resultTable.Columns.Add("ItemName")
        resultTable.Columns.Add("GUID")

        If Not web Is Nothing Then
            If Not list Is Nothing Then

                Err.Clear()
                ' A failure here is only logged, and the method carries on either way.
                siteUsers = web.SiteUsers

                If Err.Number <> 0 Then
                    ' This context is a fixed label, unlike the other log calls, which use the
                    ' running method's name.
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getItemName - Get Users", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If

                Err.Clear()

                If Err.Number <> 0 Then
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If

                Err.Clear()

                ' A failure reading Audit ends the work here and leaves the table empty.
                audit = list.Audit

                If Err.Number <> 0 Then
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                Else

                    ' The query is scoped to the site collection, then narrowed to update events
                    ' on this list.
                    auditQuery = New SPAuditQuery(web.Site)
                    If Err.Number <> 0 Then
                        ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    Else
                        If Not auditQuery Is Nothing Then

                            auditQuery.AddEventRestriction(SPAuditEventType.Update)
                            auditQuery.RestrictToList(list)

                            Dim EndDate, StartDate As Date

                            'Calculates End Date and Start Date and sets the query
                            CommonFunctions.FindStartAndEndDate(StartDate, EndDate)
                            auditQuery.SetRangeStart(StartDate)
                            auditQuery.SetRangeEnd(EndDate)

                            ' Err was zero after the constructor check, so this catches a failure
                            ' in any of the restriction or range calls above.
                            If Err.Number <> 0 Then
                                ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                            Else

                                If Not audit Is Nothing Then

                                    auditEntries = audit.GetEntries(auditQuery)

                                    If Err.Number <> 0 Then
                                        ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                    Else

                                        Dim listEntries As DataTable
                                        ' Built before the loop so that each item entry can find
                                        ' the list-level entry with the same local time. Its
                                        ' Occurred strings use the same ToString formatting as
                                        ' occurredLocal below, which is what makes the text match
                                        ' work.
                                        listEntries = CollectListEntries(web, list, auditEntries)

                                        If Not auditEntries Is Nothing Then

                                            For Each auditEntry In auditEntries
                                                ' DocLocation is compared with the server-relative
                                                ' root folder URL, which starts with a slash, hence
                                                ' the prefix. Only locations strictly inside the
                                                ' root folder pass, so entries for the root folder
                                                ' itself produce nothing here.
                                                Dim docLocation As String = "/" & auditEntry.DocLocation
                                                If docLocation.StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then

                                                    ' When cancellation is requested, the rows gathered
                                                    ' so far are still returned.
                                                    If ShouldCancelCollection() = True Then
                                                        Exit For
                                                    End If

                                                    ' Cleared for each entry so that the check after the
                                                    ' Select reports only this entry's failure.
                                                    Err.Clear()

                                                    ' Times are converted to the web's regional time
                                                    ' zone before they are used as keys, the same way
                                                    ' CollectListEntries does.
                                                    Dim occurredLocal As Date = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                                                    Dim itemId As Guid = auditEntry.ItemId

                                                    Select Case auditEntry.ItemType

                                                        ' List-level entries add no row themselves; they
                                                        ' only supply names through listEntries.
                                                        Case SPAuditItemType.List

                                                        Case Else

                                                            Dim matchingEntries As DataRow()
                                                            Dim matchingEntry As DataRow

                                                            ' The match is on formatted text, not on the Date
                                                            ' value. The default Date.ToString drops fractional
                                                            ' seconds, so two entries 400 ms apart within the
                                                            ' same second format identically and pair up.
                                                            matchingEntries = listEntries.Select("Occurred='" & occurredLocal.ToString & "'")

                                                            If Not matchingEntries Is Nothing And matchingEntries.Length > 0 Then
                                                                matchingEntry = matchingEntries(0)
                                                                Dim existingRows As DataRow()
                                                                ' Only the first item entry for each formatted time
                                                                ' gets a row. Later entries with the same text are
                                                                ' dropped even when their GUID differs.
                                                                existingRows = resultTable.Select("Occurred='" & occurredLocal.ToString & "'")

                                                                If Not existingRows Is Nothing And existingRows.Length > 0 Then
                                                                Else

                                                                    Dim newRow As DataRow

                                                                    newRow = resultTable.NewRow
                                                                    newRow("Occurred") = occurredLocal.ToString()
                                                                    ' The name comes from the matching list-level entry,
                                                                    ' while the GUID comes from this item-level entry.
                                                                    newRow("ItemName") = matchingEntry("ItemName")
                                                                    newRow("GUID") = auditEntry.ItemId.ToString
                                                                    resultTable.Rows.Add(newRow)
                                                                    If Not newRow Is Nothing Then newRow = Nothing
                                                                End If
                                                            End If
                                                    End Select

                                                    If Err.Number <> 0 Then
                                                        ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                                                    End If

                                                End If
                                            Next

                                        Else
                                            ' Reached when GetEntries returned Nothing without
                                            ' raising an error.
                                            ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Entries is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                                        End If
                                    End If
                                Else
                                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                                End If
                            End If
                        Else
                            ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        End If
                    End If
                End If

            End If

        End If

        If Not list Is Nothing Then list = Nothing
        Return resultTable

    End Function
    ''' <summary>
    ''' Returns a lookup table with one row for each distinct local occurrence time of a list-level
    ''' audit entry, holding the text of its event data as ItemName. GUID is left empty. Unlike the
    ''' check in BuildAuditRows, entries at the root folder URL itself are accepted as well as those
    ''' under it.
    ''' </summary>
    Private Function CollectListEntries(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntries As SPAuditEntryCollection) As DataTable
        On Error Resume Next
        Dim auditEntry As SPAuditEntry = Nothing
        Dim resultTable As DataTable
        Dim siteUsers As SPUserCollection
        siteUsers = Nothing
        resultTable = New DataTable
        resultTable.Columns.Add("Occurred")
        resultTable.Columns.Add("ItemName")
        resultTable.Columns.Add("GUID")

        For Each auditEntry In auditEntries
            Dim docLocation As String = "/" & auditEntry.DocLocation
            If docLocation.StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(docLocation, list.RootFolder.ServerRelativeUrl, StringComparison.InvariantCultureIgnoreCase) Then

                ' Cancelling stops the scan, and BuildAuditRows then matches against a partial
                ' lookup.
                If ShouldCancelCollection() = True Then
                    Exit For
                End If

                Err.Clear()
                Dim itemName As String

                ' Formatted the same way as in BuildAuditRows, so the Occurred keys compare equal
                ' as text.
                Dim occurredLocal As Date = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                Dim itemId As Guid = auditEntry.ItemId

                Select Case auditEntry.ItemType

                    Case SPAuditItemType.List

                        Dim xmlDocument As Xml.XmlDocument
                        xmlDocument = New Xml.XmlDocument
                        xmlDocument.XmlResolver = Nothing
                        ' EventData is wrapped in a single root element so that it parses whether
                        ' it holds one element, several elements, or bare text. With XmlResolver
                        ' set to Nothing, no external resources are fetched while loading.
                        xmlDocument.LoadXml("<xml>" & auditEntry.EventData & "</xml>")

                        If Err.Number <> 0 Then
                            ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        End If

                        If Not xmlDocument Is Nothing Then
                            ' InnerText joins every text node in the event data, so the name is
                            ' all of its text run together.
                            itemName = xmlDocument.InnerText

                            ' A blank name adds no row, so an item entry at that time finds no
                            ' match later and is left out of the report.
                            If itemName <> "" Then
                                Dim existingRows As DataRow()

                                existingRows = resultTable.Select("Occurred='" & occurredLocal.ToString & "'")

                                ' The first list entry for each formatted time wins, as in
                                ' BuildAuditRows.
                                If Not existingRows Is Nothing And existingRows.Length > 0 Then
                                Else

                                    Dim newRow As DataRow

                                    newRow = resultTable.NewRow
                                    newRow("Occurred") = occurredLocal.ToString()
                                    newRow("ItemName") = itemName

                                    resultTable.Rows.Add(newRow)
                                    If Not newRow Is Nothing Then newRow = Nothing
                                End If
                            End If
                        End If
                End Select

                If Err.Number <> 0 Then
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                End If

            End If
        Next
        ' Assigning to the function name sets the value that is returned.
        CollectListEntries = resultTable
    End Function

#End Region

#Region "List Template"
    ''' <summary>
    ''' Uses the same query setup as BuildAuditRows, but the table has a URL column as well. The
    ''' four-column table with no rows is returned unless the entries are fetched.
    ''' </summary>
    Private Function BuildAuditRowsWithUrl(ByVal web As Object, ByVal list As Object) As DataTable

        On Error Resume Next
        Dim audit As SPAudit = Nothing
        Dim auditEntries As SPAuditEntryCollection = Nothing
        Dim auditEntry As SPAuditEntry = Nothing
        Dim auditQuery As SPAuditQuery = Nothing
        Dim resultTable As DataTable
        Dim siteUsers As SPUserCollection
        Dim xmlDocument As New System.Xml.XmlDocument
        siteUsers = Nothing
        resultTable = New DataTable
        resultTable.Columns.Add("Occurred")
        resultTable.Columns.Add("ItemName")
        resultTable.Columns.Add("GUID")
        resultTable.Columns.Add("URL")

        If Not web Is Nothing Then
            If Not list Is Nothing Then

                'Reads Users According To Site

                Err.Clear() 'Clear Error Flag
                ' As in BuildAuditRows, a failure here is logged and does not stop the method.
                siteUsers = web.SiteUsers
                If Err.Number <> 0 Then
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getItemName - Get Users", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                End If

                Err.Clear()

                If Err.Number <> 0 Then
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If

                Err.Clear()

                audit = list.Audit

                If Err.Number <> 0 Then
                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                Else

                    ' A failure here, or an audit that is Nothing, leaves the empty four-column
                    ' table.
                    auditQuery = New SPAuditQuery(web.Site)
                    If Err.Number <> 0 Then
                        ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    Else
                        If Not auditQuery Is Nothing Then

                            auditQuery.AddEventRestriction(SPAuditEventType.Update)
                            auditQuery.RestrictToList(list)

                            Dim EndDate, StartDate As Date

                            'Calculates End Date and Start Date and sets the query
                            CommonFunctions.FindStartAndEndDate(StartDate, EndDate)
                            auditQuery.SetRangeStart(StartDate)
                            auditQuery.SetRangeEnd(EndDate)

                            If Err.Number <> 0 Then
                                ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                            Else

                                If Not audit Is Nothing Then

                                    ' The entries are not filtered here by folder or item type;
                                    ' all of them are passed on to BuildAuditTable.
                                    auditEntries = audit.GetEntries(auditQuery)
                                    If Err.Number <> 0 Then
                                        ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                    Else

                                        ' The table built above is replaced by BuildAuditTable's
                                        ' result. If that call raises, the statement is skipped
                                        ' under On Error Resume Next and the empty four-column
                                        ' table is returned.
                                        resultTable = BuildAuditTable(web, list, auditEntries)

                                    End If
                                Else
                                    ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                                End If
                            End If
                        Else
                            ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        End If
                    End If
                End If

            End If

        End If

        If Not list Is Nothing Then list = Nothing
        Return resultTable

    End Function

#End Region

End Class
