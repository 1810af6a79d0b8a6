' Builds DataTables of update events from a SharePoint list's audit log for the audit report. Both
' collectors make an SPAuditQuery limited to Update events on the given list and a start and end
' date, then read the matching entries with SPAudit.GetEntries. CollectAuditRows first has
' ParseAuditEntries turn the list-level entries into a lookup from local occurrence time to item
' name, then pairs each item-level entry with that lookup by identical time text.
' CollectAuditRowsWithUrl passes the entries to BuildAuditTable instead. All three methods run
' under On Error Resume Next, so a failure is logged to ErrorLog.ActiveErrorLogWriter under
' "ListReportCategory" and the method returns whatever table it has built so far.
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.Common
Imports Microsoft.SharePoint
Partial Public Class AuditReportBuilder
    Implements IPermissionReporter


    ''' <summary>
    ''' Method to return page Data
    ''' </summary>
    ''' <param name="web">object</param>
    ''' <param name="List">object</param>
    ''' <returns>DataTable</returns>
    Private Function CollectAuditRows(ByVal web As Object, ByVal List As Object) As DataTable
        ' Returns one row per distinct local time at which an item-level update entry lines up
        ' with a named list-level entry from ParseAuditEntries, carrying that name and the entry's
        ' ItemId; web and List are late-bound, so a missing member only shows up as an Err value
        ' at run time.
        Dim endDate As Date, startDate As Date
        ' Every failing statement below is skipped instead of thrown, which is why each step is
        ' followed by an Err.Number check and why the ElseIf chain only moves on when the previous
        ' step left Err at zero.
        On Error Resume Next
        Dim Audit As SPAudit = Nothing
        Dim Entries As SPAuditEntryCollection = Nothing
        Dim monthEntry As SPAuditEntry = Nothing
        Dim Query As SPAuditQuery = Nothing
        Dim rootUrl As String = Nothing, XMLObj As New System.Xml.XmlDocument
        Dim men As SPUserCollection = Nothing
        Dim table As New DataTable()
        Dim itemGuid As Guid
        ' Columns added by name alone are String columns, so Occurred holds the text of the local
        ' time and the Select filters below compare that text.
        table.Columns.Add("Occurred")
        table.Columns.Add("ItemName")
        table.Columns.Add("GUID")
        Dim itemName As String
        Dim dataTime As Date
        If (Not web Is Nothing) Then
            If (Not List Is Nothing) Then
                Err.Clear()
                men = web.SiteUsers
                If (Not Err.Number = 0) Then
                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getItemName - Get Users", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If
                Err.Clear()
                If (Not Err.Number = 0) Then
                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If
                Err.Clear()
                ' If reading the audit object fails, the error is logged and no query is built; if
                ' it returns Nothing without error, the "Audit Info is nothing" branch logs that
                ' instead.
                Audit = List.Audit
                If (Not Err.Number = 0) Then
                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                Else
                    ' The query is scoped to the site collection; if the constructor fails, Query
                    ' stays Nothing and the error is logged.
                    Query = New SPAuditQuery(web.Site)
                    If (Not Err.Number = 0) Then
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    ElseIf (Not Query Is Nothing) Then
                        Query.AddEventRestriction(SPAuditEventType.Update)
                        Query.RestrictToList(List)
                        ' The range is set from startDate and endDate as they stand after this
                        ' call, so the report covers only entries between those two dates.
                        Call Pelvera.PELMEDOR.CommonFunctions.FindStartAndEndDate(startDate, endDate)
                        Query.SetRangeStart(startDate)
                        Query.SetRangeEnd(endDate)
                        ' This single check covers the restriction calls, the date lookup and both
                        ' range setters, so any of them failing stops the read of entries.
                        If (Not Err.Number = 0) Then
                            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        ElseIf (Not Audit Is Nothing) Then
                            Entries = Audit.GetEntries(Query)
                            If (Not Err.Number = 0) Then
                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                            Else
                                ' The time-to-name lookup is built from the same entries before
                                ' the loop because item-level entries do not carry the name this
                                ' report shows.
                                Dim dtTempTable As DataTable = ParseAuditEntries(web, List, Entries)
                                If (Not Entries Is Nothing) Then

                                    ' Only entries whose location lies strictly under the list's
                                    ' root folder pass; the root folder itself fails the test
                                    ' because of the trailing slash.
                                    For Each monthEntry In Entries
                                        rootUrl = "/" & monthEntry.DocLocation
                                        If (rootUrl.StartsWith(List.RootFolder.ServerRelativeUrl + "/", System.StringComparison.InvariantCultureIgnoreCase)) Then
                                            ' When IsStopped returns True the loop ends early and
                                            ' the rows gathered so far are returned.
                                            If (IsStopped()) Then Exit For
                                            ' Cleared for each entry so the check after the Select
                                            ' reports only errors raised while handling this
                                            ' entry.
                                            Err.Clear()
                                            ' Converted with the same web time zone as in
                                            ' ParseAuditEntries; both sides must produce the same
                                            ' text for the time match to work.
                                            dataTime = web.RegionalSettings.TimeZone.UTCToLocalTime(monthEntry.Occurred)
                                            itemGuid = monthEntry.ItemId
                                            ' List-level entries are skipped here since they are
                                            ' the source of the lookup, not rows of their own.
                                            Select Case monthEntry.ItemType
                                                Case SPAuditItemType.List
                                                Case Else

                                                    Dim drTemp(), drRow As DataRow
                                                    ' With the default date format the text reaches
                                                    ' whole seconds, so an item update at 10:15:03.2
                                                    ' matches a list entry at 10:15:03.9 because both
                                                    ' give the same text.
                                                    drTemp = dtTempTable.Select("Occurred='" & dataTime.ToString & "'")

                                                    If (Not drTemp Is Nothing And drTemp.Length > 0) Then
                                                        drRow = drTemp(0)
                                                        Dim dr() As DataRow
                                                        ' Only the first entry for a given time text adds a
                                                        ' row; later entries in the same second are dropped.
                                                        dr = table.Select("Occurred='" & dataTime.ToString & "'")
                                                        If (Not dr Is Nothing And dr.Length > 0) Then

                                                        Else
                                                            Dim uRow As DataRow
                                                            uRow = table.NewRow()
                                                            uRow("Occurred") = dataTime.ToString
                                                            uRow("ItemName") = drRow.Item("ItemName")
                                                            ' The GUID comes from the item-level entry, while
                                                            ' the name comes from the matching list-level entry.
                                                            uRow("GUID") = monthEntry.ItemId.ToString
                                                            table.Rows.Add(uRow)
                                                            If (Not uRow Is Nothing) Then
                                                                uRow = Nothing
                                                            End If
                                                        End If
                                                    End If

                                            End Select
                                            ' Errors for one entry are logged and the loop carries
                                            ' on with the next entry.
                                            If (Not Err.Number = 0) Then
                                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                            End If
                                        End If
                                    Next
                                Else
                                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Entries is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                End If
                            End If
                        Else
                            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End If
                    Else
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If
                End If
            End If
        End If
        ' List is passed ByVal, so this clears only the local reference and leaves the caller's
        ' object untouched.
        If (Not List Is Nothing) Then
            List = Nothing
        End If
        ' If any step failed, the table is returned with its three columns and no rows.
        Return table
    End Function


    ''' <summary>
    ''' Method to return page Data
    ''' </summary>
    ''' <param name="web">object</param>
    ''' <param name="List">object</param>
    ''' <returns>DataTable</returns>
    Private Function CollectAuditRowsWithUrl(ByVal web As Object, ByVal List As Object) As DataTable
        ' Runs the same audit query as CollectAuditRows but lets BuildAuditTable shape the result;
        ' the four-column table below is what comes back when a step fails.
        On Error Resume Next
        Dim Audit As SPAudit = Nothing
        Dim Entries As SPAuditEntryCollection = Nothing
        Dim monthEntry As SPAuditEntry = Nothing
        Dim Query As SPAuditQuery = Nothing
        Dim rootUrl As String = Nothing, XMLObj As New System.Xml.XmlDocument
        Dim men As SPUserCollection = Nothing
        Dim table As New DataTable()
        table.Columns.Add("Occurred")
        table.Columns.Add("ItemName")
        table.Columns.Add("GUID")
        ' Unlike CollectAuditRows, this fallback table also has a URL column, so callers see the
        ' same shape even when it is empty.
        table.Columns.Add("URL")
        Dim endDate As Date, startDate As Date
        Dim itemName As String
        Dim dataTime As Date
        Dim itemGuid As Guid
        If Not web Is Nothing Then
            If Not List Is Nothing Then
                Err.Clear()
                men = web.SiteUsers
                If (Not Err.Number = 0) Then
                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getItemName - Get Users", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If
                Err.Clear()
                If (Not Err.Number = 0) Then
                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If
                Err.Clear()
                Audit = List.Audit
                If (Not Err.Number = 0) Then
                    Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                Else
                    Query = New SPAuditQuery(web.Site)
                    If (Not Err.Number = 0) Then
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    ElseIf (Not Query Is Nothing) Then
                        Query.AddEventRestriction(SPAuditEventType.Update)
                        Query.RestrictToList(List)
                        ' The date range comes from the same call as in CollectAuditRows, so both
                        ' reports cover the same period.
                        Call Pelvera.PELMEDOR.CommonFunctions.FindStartAndEndDate(startDate, endDate)
                        Query.SetRangeStart(startDate)
                        Query.SetRangeEnd(endDate)
                        If (Not Err.Number = 0) Then
                            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        ElseIf (Not Audit Is Nothing) Then
                            Entries = Audit.GetEntries(Query)
                            If (Not Err.Number = 0) Then
                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                            Else
                                ' If BuildAuditTable raises an error, the assignment does not
                                ' happen under Resume Next and the empty four-column table is
                                ' kept; this failure is not logged here.
                                table = BuildAuditTable(web, List, Entries)
                            End If
                        Else
                            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End If
                    Else
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If
                End If
            End If
        End If
        If (Not List Is Nothing) Then
            List = Nothing
        End If
        ' Returns either BuildAuditTable's result or the empty fallback table.
        Return table
    End Function


    ''' <summary>
    ''' Method to return page Data
    ''' </summary>
    ''' <param name="web">object</param>
    ''' <param name="List">object</param>
    ''' <returns>DataTable</returns>
    Private Function ParseAuditEntries(ByVal web As SPWeb, ByVal List As SPList, ByVal Entries As SPAuditEntryCollection) As DataTable
        ' Builds the lookup used by CollectAuditRows: one row per distinct local time text for
        ' list-level entries under or at the list root whose event data gives a non-empty text.
        On Error Resume Next
        Dim rootUrl As String = Nothing, men As SPUserCollection = Nothing
        Dim TempTable As New DataTable()
        TempTable.Columns.Add("Occurred")
        TempTable.Columns.Add("ItemName")
        TempTable.Columns.Add("GUID")
        Dim monthEntry As SPAuditEntry = Nothing
        ' Entries are read in collection order, which decides which entry wins when two share a
        ' time text.
        For Each monthEntry In Entries
            rootUrl = "/" & monthEntry.DocLocation
            ' List entries are located at the list's root folder itself, so that URL passes as
            ' well as the URLs under it.
            If (rootUrl.StartsWith(List.RootFolder.ServerRelativeUrl + "/", System.StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(rootUrl, List.RootFolder.ServerRelativeUrl, System.StringComparison.InvariantCultureIgnoreCase)) Then
                ' When IsStopped returns True the scan ends and the partial lookup is returned.
                If (IsStopped()) Then Exit For
                Err.Clear()
                ' Occurred is in UTC; it is turned into the web's regional local time so the text
                ' matches what CollectAuditRows computes.
                Dim dataTime As Date = web.RegionalSettings.TimeZone.UTCToLocalTime(monthEntry.Occurred)
                Dim itemGuid As Guid
                itemGuid = monthEntry.ItemId
                ' Only List-type entries add rows; every other item type passes through untouched.
                Select Case (monthEntry.ItemType)
                    Case SPAuditItemType.List
                        Dim XMLObj As System.Xml.XmlDocument, itemName As String
                        XMLObj = New System.Xml.XmlDocument
                        ' With no resolver, loading does not fetch external DTDs or entities named
                        ' in the event data.
                        XMLObj.XmlResolver = Nothing
                        ' Wrapping gives the event data a single root, which LoadXml needs when
                        ' the data holds several elements or plain text; for example "<a>Q1</a>"
                        ' becomes "<xml><a>Q1</a></xml>", whose InnerText is "Q1".
                        XMLObj.LoadXml("<xml>" & monthEntry.EventData & "</xml>")
                        If (Not Err.Number = 0) Then
                            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End If
                        ' XMLObj was created before LoadXml, so after a parse failure it is still
                        ' an empty document whose InnerText is "", which the next check skips.
                        If (Not XMLObj Is Nothing) Then
                            itemName = XMLObj.InnerText
                            ' InnerText joins every text node, so empty event data ("<xml></xml>")
                            ' gives "" and adds no row.
                            If (itemName <> "") Then
                                Dim drTemp(), drRow As DataRow
                                drTemp = TempTable.Select("Occurred='" & dataTime.ToString & "'")
                                ' An existing row for this time text wins, so the first list entry
                                ' in a given second sets the name.
                                If (Not drTemp Is Nothing And drTemp.Length > 0) Then

                                Else
                                    drRow = TempTable.NewRow()
                                    drRow("Occurred") = dataTime.ToString
                                    drRow("ItemName") = itemName
                                    TempTable.Rows.Add(drRow)
                                    If (Not drRow Is Nothing) Then
                                        drRow = Nothing
                                    End If
                                End If
                            End If
                        End If
                End Select
                ' Errors raised while handling one entry are logged and the scan moves on to the
                ' next entry.
                If (Not Err.Number = 0) Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If
            End If
        Next
        ' The GUID column is left empty; CollectAuditRows reads only Occurred and ItemName from
        ' these rows.
        Return TempTable
    End Function
End Class
