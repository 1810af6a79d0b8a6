' Turns SharePoint usage and change data into report rows, working against the report SQL database
' on _connection and against the content databases of the current web application.
' CalculateSiteHitsSummary rolls the rows in SiteMonthlyHitsTable up into per-group totals and
' writes them back in place of the originals. ProcessWebHits walks a web, and in scope 1 its whole
' subweb tree, passing each web URL to a hits collector and recording the table it returns in
' SourceTables. BuildEventQuery composes SQL over EventCache from _reportScope,
' _listTemplateFilter and the shared date settings, and GetContentDatabaseData runs that SQL on
' every content database and merges the results. FillChangeLogItems and FillListActivity turn the
' merged events into rows of _reportTable, which are saved through _reportAdapter.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator

#Region " Global Variables "

#End Region

#Region " Functions "

    ''' <summary>
    ''' Collapses SiteMonthlyHitsTable into one row per group. It reads the table schema, sums each
    ''' Int32 column, groups by every other column, reads the totals into memory, empties the table
    ''' and bulk-copies the totals back in. Errors are logged rather than raised, so a failure
    ''' partway through can leave the table emptied or only partly refilled.
    ''' </summary>
    Private Sub CalculateSiteHitsSummary()

        Dim adp As SqlDataAdapter = Nothing
        Dim oDt As DataTable = Nothing
        Dim oSqlBuilder As SqlCommandBuilder = Nothing
        Dim sCommand As String = ""
        Dim sQuery As String = ""
        Dim sGroubBy As String = ""
        Dim sQuerywith_Select As String = ""
        Dim stempCoulmnName As String = ""
        Try

            ' When the table is missing the method returns at once, so the column drops and the
            ' delete below only ever run against an existing table.
            If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_connection, "SiteMonthlyHitsTable", "CalculateListHitsSummary()") = False Then
                Exit Sub
            End If
            ' Drops the per-page columns so the remaining columns form the grouping key. The loop
            ' below also skips these two names, so they stay out of the select list even if they
            ' are still present.
            Pelvera.PELMEDOR.Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Page URL]", _connection, "")
            Pelvera.PELMEDOR.Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Last Accessed Date]", _connection, "")
            ' The condition 1=2 returns no rows, so Fill loads only the column definitions, and
            ' the loop then builds the SELECT and GROUP BY lists from them.
            adp = New SqlDataAdapter("SELECT * FROM SiteMonthlyHitsTable WHERE 1=2", _connection)
            oSqlBuilder = New SqlCommandBuilder(adp)
            adp.InsertCommand = oSqlBuilder.GetInsertCommand()

            oDt = New DataTable
            adp.Fill(oDt)
            Try
                stempCoulmnName = ""
                For Each oDc As DataColumn In oDt.Columns
                    stempCoulmnName = oDc.ColumnName
                    ' Avoid this Column.
                    If stempCoulmnName = "Last Accessed Date" Or
                        stempCoulmnName = "Page URL" Then
                        stempCoulmnName = ""
                    Else
                        stempCoulmnName = "[" & stempCoulmnName & "]"
                        ' If Column type is Int32 then include the column for sum operation.
                        If oDc.DataType.ToString = "System.Int32" Then
                            sQuerywith_Select = sQuerywith_Select & "sum(" & stempCoulmnName & ") as " & stempCoulmnName & ","
                        Else
                            sQuerywith_Select = sQuerywith_Select & stempCoulmnName & ","
                            sGroubBy = sGroubBy & stempCoulmnName & ","
                        End If
                    End If
                    stempCoulmnName = ""
                Next
                ' Removes the trailing comma left by the last column appended in the loop.
                If sQuerywith_Select.EndsWith(",") Then sQuerywith_Select = sQuerywith_Select.Remove(sQuerywith_Select.Length - 1)
                If sGroubBy.EndsWith(",") Then sGroubBy = sGroubBy.Remove(sGroubBy.Length - 1)

                sGroubBy = " GROUP BY " & sGroubBy
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "Creating listHitsSummary columns", ex.Message)
            Finally
                ' The schema adapter and table are disposed here and set to Nothing, so the outer
                ' Finally finds them null and does not dispose them again.
                If Not adp Is Nothing Then
                    adp.Dispose()
                    adp = Nothing
                End If
                If oDt IsNot Nothing Then
                    oDt.Dispose()
                    oDt = Nothing
                End If
            End Try

            Dim oDtTemp As DataTable = Nothing
            ' Rows with an empty list name or '_vti_bin' are left out of the totals, and the
            ' delete below removes them from the table as well.
            sQuery = " SELECT " & sQuerywith_Select & " FROM SiteMonthlyHitsTable WHERE [List Name]<>'' and [List Name]<>'_vti_bin' " & sGroubBy
            oDtTemp = Pelvera.PELMEDOR.Data.OpenQuery(sQuery, _connection, "CalculateHitsSummary()", False)

            ' The delete must come after the summary has been read into oDtTemp; run earlier, it
            ' would wipe out the data being summed. If oDtTemp is Nothing, nothing is written back
            ' and the table stays empty.
            Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from SiteMonthlyHitsTable", _connection, "")

            If oDtTemp IsNot Nothing Then
                If oDtTemp.Rows.Count > 0 Then
                    Dim sColtype As String
                    Dim oBulkCopy As SqlBulkCopy = New SqlBulkCopy(_connection)
                    ' Writes in batches of 1000 only for larger results. Otherwise BatchSize keeps
                    ' its default of 0, which sends all rows in a single batch.
                    If oDtTemp.Rows.Count > 1000 Then oBulkCopy.BatchSize = 1000
                    oBulkCopy.DestinationTableName = "SiteMonthlyHitsTable"
                    Dim schemaColumnTable As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    ' Reads the table's current column names and SQL types, so that any column of
                    ' the summary not in the table can be added before the copy.
                    Dim schemaQuery As SqlCommand = New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", _connection)
                    Using schemaDataReader = schemaQuery.ExecuteReader
                        While schemaDataReader.Read()
                            If schemaDataReader.GetString(0) IsNot Nothing Then schemaColumnTable.Add(schemaDataReader.GetString(0), schemaDataReader.GetString(1))
                        End While
                    End Using
                    'Add the missing columns dynamically.
                    For Each sqlColumn As DataColumn In oDtTemp.Columns
                        ' Derives the SQL type from the .NET type of the summary column: Integer
                        ' becomes Int, DateTime becomes datetime, and anything else becomes
                        ' nvarchar(MAX). If adding a column fails, the failure is logged and the
                        ' bulk copy is still attempted.
                        If Not schemaColumnTable.ContainsKey(sqlColumn.ColumnName) Then
                            sColtype = "nvarchar(MAX)"
                            If sqlColumn.DataType Is GetType(Integer) Then
                                sColtype = "Int"
                            ElseIf sqlColumn.DataType Is GetType(DateTime) Then
                                sColtype = "datetime"
                            End If
                            Try
                                Dim sqlCommand As New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & sqlColumn.ColumnName & "]" & sColtype, _connection)
                                sqlCommand.ExecuteNonQuery()
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CalculateListHitsSummary()-sqlCopy Adding the Missing column-" & sqlColumn.ColumnName)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CalculateListHitsSummary()-sqlCopy Adding the Missing column failed-" & ex.Message)
                            End Try
                        End If
                    Next
                    ' No column mappings are set, so SqlBulkCopy matches source and destination
                    ' columns by position. The summary's column order therefore has to line up
                    ' with the table's.
                    oBulkCopy.WriteToServer(oDtTemp)
                    oBulkCopy.Close()
                    oBulkCopy = Nothing
                End If
                oDtTemp.Dispose()
                oDtTemp = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GerSiteHitsSummaryCalculation()-Single Site", ex.Message)
        Finally
            If Not adp Is Nothing Then
                adp.Dispose()
                adp = Nothing
            End If
            If oDt IsNot Nothing Then
                oDt.Dispose()
                oDt = Nothing
            End If
        End Try
    End Sub

#Region " ProcessWebUsageInformation "


    ''' <summary>
    ''' Collects hits for one web and, in scope 1, recurses into each subweb with b_is_First_web set
    ''' to False. Scope 3 passes _folderPath to the collector. Scope 2 is rewritten to 3 on the
    ''' shared field, so it stays 3 for this call and for every later use of _reportScope.
    ''' </summary>
    Private Sub ProcessWebHits(ByVal oCurrentWeb As SPWeb, ByVal b_is_First_web As Boolean)

        ' Any failing statement is logged by the handler, and Resume Next then carries on with the
        ' statement after it. A failure on one web therefore does not stop the walk.
        On Error GoTo ErrorHandler

        If oCurrentWeb Is Nothing Then Exit Sub

        Dim oSiteHitsReportCalc As CommonFunctions2.SiteHitsCollector
        Dim oSubweb As SPWeb

        ' Only webs with a valid URL are collected. The subweb recursion below runs either way, so
        ' the children of a skipped web are still visited.
        If CommonFunctions2.IsValidUrl(oCurrentWeb.Url, _isScheduledTask, False, Nothing) Then
            Dim iFilterOptionKey As Integer = 0
            Dim sTableName As String = ""

            If _reportScope = 3 Or _reportScope = 2 Then
                If _reportScope = 3 Then
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & _folderPath & "'", 0)
                    oSiteHitsReportCalc = New CommonFunctions2.SiteHitsCollector(oCurrentWeb.Url, iFilterOptionKey, "Old", _reportScope, _connection, b_is_First_web, _folderPath)
                Else
                    _reportScope = 3
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & _currentWeb.Title & "'", 0)
                    oSiteHitsReportCalc = New CommonFunctions2.SiteHitsCollector(oCurrentWeb.Url, iFilterOptionKey, "Old", _reportScope, _connection, b_is_First_web)
                End If
            Else
                oSiteHitsReportCalc = New CommonFunctions2.SiteHitsCollector(oCurrentWeb.Url, iFilterOptionKey, "Old", _reportScope, _connection, b_is_First_web)
            End If

            ' GetHits2 returns the name of the table that holds this web's hits.
            ' SiteDailyHitsTable is dropped after every web, whatever the scope.
            sTableName = oSiteHitsReportCalc.GetHits2()
            Pelvera.PELMEDOR.DataTableOperations.DropRequestedTable(_connection, "SiteDailyHitsTable")
            ' Only scopes other than 3 record result tables. The first table name for a URL is
            ' kept, and later names for the same URL are ignored.
            If _reportScope <> 3 Then
                If Not String.IsNullOrEmpty(sTableName) Then
                    If SourceTables.ContainsKey(oCurrentWeb.Url) = False Then
                        SourceTables.Add(oCurrentWeb.Url, sTableName)
                    End If
                End If
            Else
                If String.IsNullOrEmpty(_folderPath) Then
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & _currentWeb.Title & "'", 0)
                Else
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & _folderPath & "'", 0)
                End If
            End If
            sTableName = ""
            oSiteHitsReportCalc = Nothing
        End If
        ' _processedCount counts only subwebs, not the starting web. Each subweb is disposed once
        ' its whole subtree has been processed.
        If _reportScope = 1 Then
            If oCurrentWeb.Webs.Count > 0 Then
                For Each oSubweb In oCurrentWeb.Webs
                    _processedCount = _processedCount + 1
                    ProcessWebHits(oSubweb, False)
                    oSubweb.Dispose()
                Next
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ProcessMonthlyPageHitsInfo()", Err.Number & vbTab & Err.Description & vbTab & oCurrentWeb.Url)
        Resume Next
    End Sub
#End Region

    ''' <summary>
    ''' Runs sQuery against every content database of the web's web application and merges all rows
    ''' into one table. Each database gets a new connection, which is closed after its fill.
    ''' </summary>
    Private Function GetContentDatabaseData(ByVal oSpWeb As SPWeb, ByVal sQuery As String, Optional ByVal sListId As String = "") As DataTable
        Dim sConnectionString As String = ""

        Dim sqlAdapter As SqlDataAdapter = Nothing
        Dim sqlConnection As SqlConnection = Nothing
        Dim oDt As DataTable = New DataTable
        Dim oTempDt As DataTable = New DataTable
        Dim oWebApp As SPWebApplication = Nothing
        ' With Resume Next in the handler, an Open failure falls through to the state check, which
        ' fails, so that database is skipped and the loop moves on to the next one.
        On Error GoTo ErrorHandler
        oWebApp = oSpWeb.Site.WebApplication
        If oWebApp IsNot Nothing Then
            If oWebApp.ContentDatabases.Count > 0 Then
                For Each oSpContentDb As SPContentDatabase In oWebApp.ContentDatabases
                    sConnectionString = oSpContentDb.DatabaseConnectionString
                    sqlConnection = New SqlConnection(sConnectionString)

                    sqlConnection.Open()
                    If (sqlConnection IsNot Nothing) And sqlConnection.State = ConnectionState.Open Then
                        sqlAdapter = New SqlDataAdapter(sQuery, sqlConnection)
                        If sqlAdapter IsNot Nothing Then
                            sqlAdapter.Fill(oTempDt)
                            If oTempDt IsNot Nothing Then
                                ' Merge appends the rows of this database to oDt. A fresh oTempDt
                                ' is created afterwards so the next fill does not carry rows from
                                ' the previous database.
                                oDt.Merge(oTempDt, True)
                                oTempDt = New DataTable
                            End If
                            sqlAdapter = Nothing
                            sqlConnection.Close()
                            sqlConnection = Nothing
                        End If
                    End If
                    sConnectionString = ""
                Next
            End If
            oWebApp = Nothing
        End If
        Return oDt
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSPChangeDataFromContentDatabases", Err.Number & vbTab & Err.Description, oSpWeb.Url, " query: " & sQuery)
        Resume Next
    End Function

    ''' <summary>
    ''' Builds the EventCache SQL. With Daysrange the query returns listId and has no document join.
    ''' Without it, the query inner-joins alldocs on DocId to pick up LeafName and size, and the
    ''' trailing "and" makes the scope filter part of the ON clause. The event-type and date
    ''' conditions are then appended.
    ''' </summary>
    Private Function BuildEventQuery(ByVal oChangeLog As ReportScope, Optional ByVal Daysrange As Boolean = False) As String
        On Error Resume Next
        Dim sFilterTempStr As String = ""
        Dim sQuery As String = ""
        Dim sWebIdFilter As String = ""
        If Daysrange Then
            sQuery = "Select distinct ec.SiteId,ec.webId,ec.listId,ec.ItemName,ec.ItemFullUrl,ec.eventtime,ec.modifiedby,ec.EventType from eventcache ec where "
        Else
            sQuery = "Select distinct ec.EventTime,ec.SiteId,ec.WebId,ec.DocId,ec.ItemName,ec.ItemFullUrl,ec.ModifiedBy,d.LeafName,d.size,ec.EventType from EventCache ec" _
            & " inner join alldocs d on ec.DocId=d.Id and "
        End If

        ' Scope 3 filters on the current list. With the "All" template filter, scope 2 filters on
        ' the current web id and scope 1 uses the condition built by BuildWebIdFilter. Any other
        ' filter value uses the list condition built by EnumerateListIds.
        If _reportScope = 3 Then
            sQuery = sQuery & " ec.listId ='" & _currentList.ID.ToString & "'"
        ElseIf _listTemplateFilter = "All" Then  ' Check whether the Filter option is "All"
            If _reportScope = 2 Then
                sQuery = sQuery & " ec.WebId ='" & _currentWeb.ID.ToString & "'"
            ElseIf _reportScope = 1 Then
                sWebIdFilter = BuildWebIdFilter(_currentWeb)
                sQuery = sQuery & " (" & sWebIdFilter & ") "
            End If
        Else
            EnumerateListIds(_currentWeb, _currentWeb.Lists, sFilterTempStr, False, Nothing, False, 0)
            sFilterTempStr = sFilterTempStr.Trim
            ' Removes the trailing OR left after the last list condition, so the group in
            ' parentheses stays valid SQL. For example, "ec.listId='a' OR ec.listId='b' OR"
            ' becomes "ec.listId='a' OR ec.listId='b'".
            If sFilterTempStr.EndsWith("OR") Then sFilterTempStr = sFilterTempStr.Remove(sFilterTempStr.Length - 2, 2)
            sQuery = sQuery & " (" & sFilterTempStr & ") "
        End If

        If Not String.IsNullOrEmpty(sQuery) Then
            ' The codes for None, Modified and Deleted are the ones GetTransactionType labels Item
            ' Added, Item Modified and Item Deleted. Restore sets no event-type filter and keeps
            ' only events with a ModifiedBy value, so every event type can appear.
            If oChangeLog = ReportScope.None Then
                sQuery = sQuery & " and ec.EventType=4097 "
            ElseIf oChangeLog = ReportScope.Modified Then
                sQuery = sQuery & " and ec.EventType=8194 "
            ElseIf oChangeLog = ReportScope.Deleted Then
                sQuery = sQuery & " and ec.EventType=16388 "
            ElseIf oChangeLog = ReportScope.Restore Then
                sQuery = sQuery & " and ec.Modifiedby is not null "
            End If
            Dim dReportEndDate As DateTime
            Dim dReportStartDate As DateTime

            ' If the date range was never changed, the report falls back to the days option.
            If Pelvera.PELMEDOR.Common.IsReportDaysDateRangeChanged = False Then
                Pelvera.PELMEDOR.Common.ReportDaysOptionSelected = True
            End If

            If Pelvera.PELMEDOR.Common.ReportDaysOptionSelected Then
                ' Interactive runs take the day count from the shared setting, but only when that
                ' setting was changed. Scheduled runs keep their own _reportDays.
                If _isScheduledTask = False Then
                    If Pelvera.PELMEDOR.Common.IsReportDaysDateRangeChanged Then
                        _reportDays = Pelvera.PELMEDOR.Common.ReportDays
                    End If
                End If
                Dim runtime As DateTime = DateTime.UtcNow.Date

                ' The window starts at 00:00 UTC _reportDays before today. For example, a value of
                ' 7 gives midnight seven days ago. It ends at the latest EventTime in EventCache
                ' rather than at the current time.
                dReportStartDate = runtime.AddDays(-_reportDays)
                sQuery = sQuery & " and ec.EventTime >='" & dReportStartDate.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' and ec.EventTime <=(select max(Eventtime) from EventCache)"
            Else

                ' The explicit start date is converted to UTC in the same way as the end date, so
                ' both bounds are compared against the UTC EventTime.
                dReportStartDate = Pelvera.PELMEDOR.Common.ReportStartDate
                Dim reportEndDay As DateTime = Pelvera.PELMEDOR.Common.ReportEndDate
                ' Ends at 23:59:59 of the end date so events during the whole last day are
                ' included. The local dates are compared in UTC, as EventTime is stored.
                dReportEndDate = New DateTime(reportEndDay.Year, reportEndDay.Month, reportEndDay.Day, 23, 59, 59, DateTimeKind.Local)
                sQuery = sQuery & " and ec.EventTime >='" & dReportStartDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' and ec.EventTime <='" & dReportEndDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
        End If
        Return sQuery

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "BuildQuery", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next
    End Function

    ''' <summary>
    ''' Writes one report row per EventCache event of the requested kind. Each event's ModifiedBy
    ''' display name is resolved to a login name through the site users. EventTime is shown in local
    ''' time, and scope 1 resolves the owning web of each event.
    ''' </summary>
    Private Sub FillChangeLogItems(ByVal oChangeLog As ReportScope)
        On Error GoTo ErrorHandler
        Dim sQuery As String = ""
        Dim oDataTableWebDocuments As DataTable = New DataTable
        Dim htWebTitleAndUrl As Hashtable = New Hashtable
        Dim oDataRow As DataRow
        Dim iUserSID As Integer = 0
        Dim sWebUrl As String = ""
        Dim sWebTitle As String = ""
        Dim sSiteId As String = ""
        Dim sWebId As String = ""
        Dim htCurrentUsers As Hashtable = New Hashtable
        Dim sMODIFIEDBY As String = ""
        Dim sMODIFIEDBYLOGINNAME As String = ""
        Dim iDatatableRowsCount As Integer = 0
        Dim iRowsCounter As Integer = 0
        ' Shows marquee progress while the query runs, because the row count is not yet known.
        StatusUpdater.MarqueeStyle = True
        If oChangeLog = ReportScope.None Then
            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information...")
        ElseIf oChangeLog = ReportScope.Modified Then
            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information...")
        ElseIf oChangeLog = ReportScope.Deleted Then
            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information...")
        End If
        ' Maps display name to login name. When two users share a display name, Add raises an
        ' error that is logged and skipped, so the first login name is kept.
        For Each OSPUser As SPUser In _currentWeb.SiteUsers
            htCurrentUsers.Add(OSPUser.Name, OSPUser.LoginName)
        Next
        If oChangeLog = ReportScope.None Then
            sQuery = BuildEventQuery(ReportScope.None, False)
        ElseIf oChangeLog = ReportScope.Modified Then
            sQuery = BuildEventQuery(ReportScope.Modified, False)
        ElseIf oChangeLog = ReportScope.Deleted Then
            sQuery = BuildEventQuery(ReportScope.Deleted, False)
        ElseIf oChangeLog = ReportScope.Restore Then
            sQuery = BuildEventQuery(ReportScope.Restore, False)
        End If
        ' Uses the non-Daysrange query, so LeafName and size from alldocs are available for the
        ' Item Name and Size columns.
        oDataTableWebDocuments = GetContentDatabaseData(_currentWeb, sQuery, "")
        iDatatableRowsCount = oDataTableWebDocuments.Rows.Count
        If iDatatableRowsCount > 0 Then
            Pelvera.PELMEDOR.Common.ListActivityAndTransactionReportUnavailableDescription = ""
            For Each oDRChanges As DataRow In oDataTableWebDocuments.Rows
                iRowsCounter = iRowsCounter + 1
                ' Cancellation is checked before each row. Rows written before the cancel have
                ' already been saved through the adapter and remain.
                If StatusUpdater.IsCancelRequested Then
                    StatusUpdater.CancelProcess()
                    Exit For
                Else
                    StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information...", 0)
                End If
                oDataRow = _reportTable.NewRow
                ' In scope 1, each event's site and web ids are resolved to a URL and title by
                ' GetWebUrlAndTitle, with htWebTitleAndUrl passed in for the whole loop. If an
                ' event has no WebId, the URL and title of the previous row are reused.
                If _reportScope = 1 Then
                    sSiteId = oDRChanges("SiteId").ToString
                    sWebId = oDRChanges("WebId").ToString
                    If Not String.IsNullOrEmpty(sWebId) Then
                        GetWebUrlAndTitle(sSiteId, sWebId, htWebTitleAndUrl, sWebUrl, sWebTitle)
                        sWebId = ""
                        sSiteId = ""
                    End If
                Else
                    sWebUrl = _currentWeb.Url
                    sWebTitle = _currentWeb.Title
                End If
                oDataRow("Web URL") = sWebUrl
                oDataRow("Web TitLe") = sWebTitle
                oDataRow("Item URL") = oDRChanges("ItemFullUrl")
                oDataRow("Item Name") = oDRChanges("LeafName")
                ' ModifiedBy holds a display name. If no site user has that name, the login name
                ' column is left empty, because sMODIFIEDBYLOGINNAME is cleared after each row.
                sMODIFIEDBY = oDRChanges("ModifiedBy")
                If htCurrentUsers.ContainsKey(sMODIFIEDBY) = True Then
                    sMODIFIEDBYLOGINNAME = htCurrentUsers(sMODIFIEDBY)
                Else
                    sMODIFIEDBY = sMODIFIEDBY
                End If
                If oChangeLog = ReportScope.None Then
                    oDataRow("Created By - User Name") = sMODIFIEDBYLOGINNAME
                    oDataRow("Created By - Display Name") = sMODIFIEDBY
                    oDataRow("Created Date") = CType(oDRChanges("EventTime"), System.DateTime).ToLocalTime
                ElseIf oChangeLog = ReportScope.Modified Then
                    oDataRow("Modified By - User Name") = sMODIFIEDBYLOGINNAME
                    oDataRow("Modified By - Display Name") = sMODIFIEDBY
                    oDataRow("Modified Date") = CType(oDRChanges("EventTime"), System.DateTime).ToLocalTime
                ElseIf oChangeLog = ReportScope.Deleted Then
                    oDataRow("Deleted By - User Name") = sMODIFIEDBYLOGINNAME
                    oDataRow("Deleted By - Display Name") = sMODIFIEDBY
                    oDataRow("Deleted Date") = CType(oDRChanges("EventTime"), System.DateTime).ToLocalTime
                ElseIf oChangeLog = ReportScope.Restore Then
                    Dim sTransType As String = ""
                    ' Restore mode writes a transaction label per row, using the same
                    ' code-to-label mapping as GetTransactionType. Unknown codes are also logged
                    ' with the item URL.
                    If oDRChanges("EventType") = "4097" Then
                        sTransType = "Item Added"
                    ElseIf oDRChanges("EventType") = "8194" Then
                        sTransType = "Item Modified"
                    ElseIf oDRChanges("EventType") = "16388" Then
                        sTransType = "Item Deleted"
                    ElseIf oDRChanges("EventType") = "131081" Then
                        sTransType = "Item Restored"
                    ElseIf oDRChanges("EventType") = "32768" Then
                        sTransType = "Item Renamed"
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "()", "ItemFullUrl: " & oDRChanges("ItemFullUrl"), "   EventType: " & oDRChanges("EventType"))
                        sTransType = "Other Events"
                    End If
                    If Not String.IsNullOrEmpty(sTransType) Then
                        oDataRow("Transaction") = sTransType
                    End If
                    oDataRow("Transaction Date") = CType(oDRChanges("EventTime"), System.DateTime).ToLocalTime
                    oDataRow("Performed By - User Name") = sMODIFIEDBYLOGINNAME
                    oDataRow("Performed By - Display Name") = sMODIFIEDBY
                End If
                ' Converts bytes to MB at three decimals, falling back to four when three would
                ' round to zero. For example, 1572864 bytes gives 1.5, and 500 bytes gives 0.000
                ' at three decimals and 0.0005 at four. Zero bytes leaves the column unset.
                If Not IsDBNull(oDRChanges("size")) Then
                    Dim sizeInMb As Decimal = oDRChanges("size") / 1048576
                    If sizeInMb > 0 Then
                        Dim unroundedSize As Decimal = sizeInMb
                        sizeInMb = Decimal.Round(sizeInMb, 3)
                        If sizeInMb = 0 Then
                            sizeInMb = Decimal.Round(unroundedSize, 4)
                        End If
                        oDataRow("Size (in MB)") = sizeInMb
                    End If
                End If

                ' Each row is saved on its own and then cleared, so _reportTable never holds more
                ' than one row. This keeps memory flat for large event sets.
                _reportTable.Rows.Add(oDataRow)
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                sMODIFIEDBY = ""
                sMODIFIEDBYLOGINNAME = ""
                oDataRow = Nothing
            Next
        Else
            ' Sets the empty-result message that other code reads when no events matched.
            Pelvera.PELMEDOR.Common.ListActivityAndTransactionReportUnavailableDescription =
             "No Transactions were performed for the given days or date range."
        End If
        htWebTitleAndUrl.Clear()
        htWebTitleAndUrl = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSPChangeLogItemsInformation", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes list activity rows. The query uses Daysrange mode, which returns listId, and Restore,
    ''' which returns all event types that have a ModifiedBy. Scope 3 produces one row for the
    ''' current list; other scopes pass the whole event table to EnumerateListIds with the list
    ''' counters reset first.
    ''' </summary>
    Private Sub FillListActivity(ByVal oChangeLog As ReportScope)
        On Error GoTo ErrorHandler
        Dim sQuery As String = ""
        Dim oDataTableWebDocuments As DataTable = New DataTable
        Dim iRowsCount As Integer = 0
        Dim iDataTableRowCount As Integer = 0
        _totalListCount = 0
        _percentDone = 0
        _listsDone = 0
        StatusUpdater.MarqueeStyle = True
        If _reportScope = 3 Then
            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information for " & _currentList.RootFolder.Url)
        Else
            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information for " & _currentWeb.Url)
        End If
        sQuery = BuildEventQuery(ReportScope.Restore, True)
        oDataTableWebDocuments = GetContentDatabaseData(_currentWeb, sQuery, "")

        If _reportScope = 3 Then
            Dim oDataRowList As DataRow = _reportTable.NewRow
            oDataRowList("web URL") = _currentWeb.Url
            oDataRowList("web Title") = _currentWeb.Title
            oDataRowList("list URL") = _currentList.RootFolder.Url
            oDataRowList("list name") = _currentList.Title

            ' Selects this list's events in memory, oldest first, for FillActivityDetails. The
            ' list row is written even when no events match.
            Dim oSelectedListEvents As DataRow() = oDataTableWebDocuments.Select("listid='" & _currentList.ID.ToString & "'", "eventtime asc")
            iRowsCount = oSelectedListEvents.Length
            If iRowsCount > 0 Then
                FillActivityDetails(oDataRowList, oSelectedListEvents)
            End If
            _reportTable.Rows.Add(oDataRowList)
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            oDataRowList = Nothing

            oSelectedListEvents = Nothing
        Else
            Dim iDbCounter As Integer = 0
            ' CountLists runs after the counters above are reset, and the marquee is then switched
            ' off so progress can be shown in steps.
            CountLists(_currentWeb, iDbCounter)
            StatusUpdater.MarqueeStyle = False
            StatusUpdater.OnProcessStatusUpdate("Retrieving " & _reportLabel & " information for " & _currentWeb.Url, 0)
            EnumerateListIds(_currentWeb, _currentWeb.Lists, "", True, oDataTableWebDocuments, False, 0)
        End If
        oDataTableWebDocuments = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListActivityInformation1", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Maps an EventType code, passed as a string, to a report label. Codes that are not listed
    ''' give "Other Events".
    ''' </summary>
    Private Function GetTransactionType(ByVal sTypenumber As String) As String
        On Error GoTo ErrorHandler
        Dim sTransType As String = ""
        If sTypenumber = "4097" Then
            sTransType = "Item Added"
        ElseIf sTypenumber = "8194" Then
            sTransType = "Item Modified"
        ElseIf sTypenumber = "16388" Then
            sTransType = "Item Deleted"
        ElseIf sTypenumber = "131081" Then
            sTransType = "Item Restored"
        ElseIf sTypenumber = "32768" Then
            sTransType = "Item Renamed"
        Else
            sTransType = "Other Events"
        End If
        Return sTransType
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetTypeOfTransaction()", Err.Number & vbTab & Err.Description)

        Resume Next
    End Function

#End Region

End Class
