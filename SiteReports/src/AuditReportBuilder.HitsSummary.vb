' Builds a per-list monthly hits summary for one SharePoint web or, when _scopeMode is 1, for a
' web and all its subwebs, and keeps it in SiteMonthlyHitsTable on _connection. ProcessWebHits
' walks the webs, has a SiteHitsCollector load each web's hits into its own table, and records
' those table names in _webTableNames. PopulateMonthlyHitsTable then merges those tables into
' SiteMonthlyHitsTable: it creates the table from the first one and bulk-copies the rest into it.
' PrepareHitsTables derives a List Name column and collapses the rows into summed groups.
' PruneNonMatchingListHits deletes rows for lists whose template was not selected.
' QueryContentDatabases runs one query against each content database of a web application.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.Text
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region " Global Declarations "
    ''' <summary>
    ''' Counts subwebs visited during a recursive walk; together with _totalWebCount it gives the
    ''' progress percentage in ProcessWebHits.
    ''' </summary>
    Dim _processedWebCount As Integer
    ''' <summary>
    ''' Expected number of subwebs for the recursive walk. It is only read here, and progress is
    ''' reported only while it is at least _processedWebCount.
    ''' </summary>
    Dim _totalWebCount As Integer
    ''' <summary>
    ''' Maps a web URL to the name of the table its SiteHitsCollector filled. The first key added
    ''' for a URL wins, and PopulateMonthlyHitsTable reads the map to merge those tables.
    ''' </summary>
    Dim _webTableNames As Hashtable
#End Region

    ''' <summary>
    ''' Deletes hit rows of lists whose base template is not one of the types named in
    ''' _listTemplateNames. The check is done per web, and when _scopeMode is 1 the method recurses
    ''' into the subwebs. Cancellation is checked before each template and each list, and it returns
    ''' at once, so a cancelled run leaves the remaining rows untouched.
    ''' </summary>
    Private Sub PruneNonMatchingListHits(ByVal objWeb As Microsoft.SharePoint.SPWeb, _
                                         ByVal objSPListCollection As Microsoft.SharePoint.SPListCollection)
        Try
            Dim objSPListTemplateCol As SPListTemplateCollection = objWeb.ListTemplates
            Dim listTemplateName As String = ""
            Dim selectedListType As String() = Nothing
            ' _listTemplateNames holds one template name or several joined by "|"; for example,
            ' "Document Library|Tasks" gives two names to compare.
            If _listTemplateNames.Contains("|") Then
                selectedListType = _listTemplateNames.Split("|"c)
            Else
                ' This creates a two-element array whose second slot stays Nothing, so only the
                ' first slot holds a name to compare.
                selectedListType = New String(1) {}
                selectedListType(0) = _listTemplateNames
            End If
            For Each objSPListTemplate As SPListTemplate In objSPListTemplateCol
                Dim i As Integer
                Dim selectedList As SPList

                If CheckCancelled() Then
                    Return
                End If

                Try
                    For i = 0 To selectedListType.Length - 1
                        ' The list scan below runs once for each selected template present in this
                        ' web. Repeating it only reissues the same deletes, so the result does not
                        ' depend on how many templates match.
                        If objSPListTemplate.Name = selectedListType(i) Then

                            'if its a matching type then go with the selection
                            listTemplateName = CType(objSPListTemplate.Type, String)
                            For Each selectedList In objSPListCollection
                                If CheckCancelled() Then
                                    Return
                                End If
                                Try
                                    'Remove the hits of lists whose base template differs from every selected template type
                                    If Not IsSelectedTemplateType(objSPListTemplateCol, selectedList.BaseTemplate, selectedListType) Then
                                        ' Rows are matched on both list title and web URL, so a
                                        ' list with the same title in another web keeps its hits.
                                        Data.ExecuteQuery("Delete from SiteMonthlyHitsTable where [List Name]=" & _
                                                          StringFormat.Quotes(selectedList.Title) & " and [Web URL]=" & StringFormat.Quotes(objWeb.Url), _connection, "GetListMonthlyHitsForSelectedListType()")
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                            ' Failures on single lists are swallowed above, so one bad list does
                            ' not stop the scan of the others.
                            listTemplateName = ""
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListMonthlyHitsForSelectedListType()-1", ex.Message)
                End Try
            Next
            objSPListTemplateCol = Nothing

            '//Logic for recursive web and it's sites
            If _scopeMode = 1 Then
                ' Each subweb returned by the Webs collection is disposed right after its
                ' recursive pass. Deeper levels are handled inside that recursive call.
                For Each subWeb As SPWeb In objWeb.Webs
                    Try
                        PruneNonMatchingListHits(subWeb, subWeb.Lists)
                        subWeb.Dispose()
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListMonthlyHitsForSelectedListType()", (ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the web offers a template of the list's base type whose name is among the
    ''' selected names. For example, a list based on the document library type matches when
    ''' selectedNames contains the name of that web's document library template. An empty template
    ''' collection gives False, so such a list is deleted.
    ''' </summary>
    Private Function IsSelectedTemplateType(ByVal templates As SPListTemplateCollection, ByVal baseTemplate As SPListTemplateType, ByVal selectedNames As String()) As Boolean
        For Each t As SPListTemplate In templates
            If t.Type = baseTemplate AndAlso Array.IndexOf(selectedNames, t.Name) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Adds a [List Name] column to SiteMonthlyHitsTable and fills it from [Page URL]. It runs
    ''' before BuildHitsSummary, which groups and filters rows on this column.
    ''' </summary>
    Private Sub EnsureListNameColumn()
        Dim objListName As String = ""
        Dim objListnameRecord As System.Data.DataTable
        Dim i As DataRow
        Dim strQuery As String = ""
        Dim pageUrl As String
        Dim ListName As String
        Try

            Dim AlterTblListName As String = "ALTER TABLE SiteMonthlyHitsTable ADD [List Name] nVarchar(300)"
            ' SUBSTRING from position 0 with length charindex keeps the text before the first
            ' slash. For 'lists/Tasks/AllItems.aspx', charindex is 6, so 5 characters remain:
            ' 'lists'. A URL with no slash gives charindex 0 and an empty name.
            strQuery = "UPDATE SiteMonthlyHitsTable SET [List Name] =substring([Page URL],0,(SELECT charindex('/',[Page URL])))"

            If Data.DoesTableExistsInDatabase(_connection, "SiteMonthlyHitsTable", "ConstructQueryToCreateListNameField()") Then
                ' If the ALTER fails and raises, control jumps to the outer Catch and the UPDATE
                ' below is skipped.
                Data.ExecuteQuery(AlterTblListName, _connection, "WriteListHitsMonthlyInfoIntoDB()")
                Data.ExecuteQuery(strQuery, _connection, "WriteListHitsMonthlyInfoIntoDB()")
                objListnameRecord = Nothing
                ' Pages under the "lists" folder all got the same name 'lists', so these rows are
                ' reworked to take the next path segment instead.
                objListnameRecord = Data.OpenQuery("SELECT * from SiteMonthlyHitsTable where [List Name]='lists'", _connection, "ConstructQueryToCreateListNameField()", False)
                If Not objListnameRecord Is Nothing Then
                    If objListnameRecord.Rows.Count > 0 Then
                        For Each i In objListnameRecord.Rows
                            Try
                                pageUrl = CType(i("Page URL"), String)
                                ListName = CType(i("List Name"), String)
                                objListName = ""

                                MsgBox(" pageUrl - " & pageUrl)
                                MsgBox(" listName - " & ListName)

                                If Not String.IsNullOrEmpty(pageUrl) Then
                                    ' Skipping 6 characters drops "lists/", and the text up to the
                                    ' next slash is the list folder. For
                                    ' 'lists/Tasks/AllItems.aspx' this gives 'Tasks'. With no
                                    ' further slash, IndexOf returns -1, Substring throws, and the
                                    ' inner Catch leaves that row as 'lists'.
                                    objListName = pageUrl.Substring(6)
                                    objListName = objListName.Substring(0, objListName.IndexOf("/"))
                                    Data.ExecuteQuery("Update SiteMonthlyHitsTable set [List Name]=" & StringFormat.Quotes(objListName) & " where [Page URL]=" & StringFormat.Quotes(pageUrl), _connection, "ConstructQueryToCreateListNameField()")
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsMonthlyInfoIntoDB()-creating ListName column ", ex.Message & vbTab & _web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Merges the per-web hit tables named in _webTableNames into SiteMonthlyHitsTable. The first
    ''' key creates the target with SELECT INTO, which copies that table's columns and rows. Every
    ''' later key is appended with BulkCopyHitsIntoMonthlyTable.
    ''' </summary>
    Private Sub PopulateMonthlyHitsTable()
        Dim flgCount As Integer

        Dim strCompleteQuery As String
        Try
            If Not _webTableNames Is Nothing Then
                If _webTableNames.Keys.Count > 0 Then
                    ' Hashtable keys come back in hash order, not insertion order, so which web's
                    ' table defines the initial schema is not fixed.
                    For Each tablename As String In _webTableNames.Keys
                        strCompleteQuery = ""
                        strCompleteQuery = CStr(_webTableNames(tablename))
                        If flgCount = 0 Then
                            If Not String.IsNullOrEmpty(strCompleteQuery) AndAlso Data.DoesTableExistsInDatabase(_connection, strCompleteQuery, "PopulateAllMonthlyHitsTableEntries()") Then
                                Data.ExecuteQuery("Select * into SiteMonthlyHitsTable" & _
                                                  " from " & strCompleteQuery, _connection, "PopulateAllMonthlyHitsTableEntries()")
                            End If
                        Else
                            If Data.DoesTableExistsInDatabase(_connection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") Then
                                BulkCopyHitsIntoMonthlyTable(strCompleteQuery)
                            End If
                        End If
                        ' The flag is set after the first key even when SELECT INTO was skipped.
                        ' Later tables are then copied only if SiteMonthlyHitsTable already
                        ' exists.
                        flgCount = 1
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "PopulateAllMonthlyHitsTableEntries()", ex.Message)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Appends every row of the named table to SiteMonthlyHitsTable. Before copying, it adds any
    ''' source column the target lacks, so tables with differing column sets can still be merged.
    ''' </summary>
    Private Sub BulkCopyHitsIntoMonthlyTable(ByVal dbToTableName As String)
        Dim dbFromTable As New DataTable
        Dim CopySqlQuery As String
        Dim bulkCopy As SqlBulkCopy = Nothing
        Try
            bulkCopy = New SqlBulkCopy(_connection)
            Dim topictblNames As New Dictionary(Of String, String)()
            CopySqlQuery = "Select * from " & dbToTableName
            dbFromTable = Data.OpenQuery(CopySqlQuery, _connection, "", False)
            bulkCopy.DestinationTableName = "SiteMonthlyHitsTable"

            ' Reads the target's current column names, so each source column can be checked
            ' against them before the copy.
            Dim cmdTopicTblFields As New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", _connection)
            Dim drTopicTblFields As SqlDataReader = cmdTopicTblFields.ExecuteReader()
            Try
                While drTopicTblFields.Read()
                    If drTopicTblFields.GetString(0) IsNot Nothing Then
                        topictblNames.Add(drTopicTblFields.GetString(0), drTopicTblFields.GetString(1))
                    End If
                End While
            Finally
                If drTopicTblFields IsNot Nothing Then
                    DirectCast(drTopicTblFields, IDisposable).Dispose()
                End If
            End Try

            'add the columns that the target table lacks
            For Each column As DataColumn In dbFromTable.Columns
                If Not topictblNames.ContainsKey(column.ColumnName) Then
                    Dim colType As String
                    ' Type mapping for added columns: Int32 becomes Int, DateTime becomes
                    ' datetime, and anything else is stored as nvarchar(MAX).
                    colType = "nvarchar(MAX)"
                    If column.DataType Is GetType(System.Int32) Then
                        colType = "Int"
                    ElseIf column.DataType Is GetType(System.DateTime) Then
                        colType = "datetime"
                    End If
                    Try
                        ' A failure to add one column is logged and the loop goes on, so the later
                        ' bulk copy may still fail for that column.
                        Dim objSqlComm As New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & column.ColumnName & "]" & colType, _connection)
                        objSqlComm.ExecuteNonQuery()
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column-" & column.ColumnName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column failed-" & ex.Message)
                    End Try
                End If
            Next

            If Not dbFromTable Is Nothing Then
                If dbFromTable.Rows.Count > 0 Then
                    ' Without a BatchSize, SqlBulkCopy sends all rows as one batch. Above 1000
                    ' rows they are sent in batches of 1000.
                    If dbFromTable.Rows.Count > 1000 Then
                        bulkCopy.BatchSize = 1000
                    End If
                    ' No column mappings are set, so SqlBulkCopy matches source and target columns
                    ' by ordinal position.
                    bulkCopy.WriteToServer(dbFromTable)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "PopulateAllMonthlyHitsTableEntries()-sqlCopy from: ", ex.Message)
        Finally
            If Not dbFromTable Is Nothing Then
                dbFromTable.Dispose()
                dbFromTable = Nothing
            End If
            If Not bulkCopy Is Nothing Then
                bulkCopy.Close()
                bulkCopy = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the List Name column must exist and be filled before BuildHitsSummary
    ''' groups and filters on it.
    ''' </summary>
    Private Sub PrepareHitsTables()
        'call the methods for building & populating the List Hits Summary table for various reports.
        EnsureListNameColumn()
        BuildHitsSummary()
    End Sub

    ''' <summary>
    ''' Rewrites SiteMonthlyHitsTable in place as one row per group of its non-integer columns, with
    ''' every Int32 column summed. The summary is read into memory first, then the table is emptied
    ''' and the summary is bulk-copied back.
    ''' </summary>
    Private Sub BuildHitsSummary()
        Dim strListHitColumnName As String = ""
        strListHitColumnName = ""
        Dim lastRowNumber As Integer = 0
        Dim dt As DataTable = Nothing
        Dim da As SqlDataAdapter = Nothing
        Dim cb As SqlCommandBuilder = Nothing
        Dim sumfields As String = ""
        Dim strWhereclasues As String = ""
        Dim strInsert As String = ""
        Try
            If Data.DoesTableExistsInDatabase(_connection, "SiteMonthlyHitsTable", "CalculateListHitsSummary()") Then

                'alter sitehits table
                Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Page URL]", _connection, "")
                Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Last Accessed Date]", _connection, "")

                ' WHERE 1=2 returns no rows, so Fill only loads the column schema used to build
                ' the query.
                da = New SqlDataAdapter("SELECT * FROM SiteMonthlyHitsTable WHERE 1=2", _connection)
                cb = New SqlCommandBuilder(da)
                da.InsertCommand = cb.GetInsertCommand

                dt = New DataTable
                da.Fill(dt)
                Try
                    '//find the columns & do filtering 
                    Dim strdtcolumn As String = ""
                    For Each column As DataColumn In dt.Columns
                        strdtcolumn = column.ColumnName
                        If strdtcolumn <> "Page URL" And strdtcolumn <> "Last Accessed Date" Then
                            strdtcolumn = "[" & strdtcolumn & "]"

                            'build the select list and the group by list
                            If column.DataType.ToString() = "System.Int32" Then
                                sumfields += "sum(" + strdtcolumn + ") as " + strdtcolumn + ","
                            Else
                                sumfields = sumfields + strdtcolumn + ","
                                strWhereclasues = strWhereclasues + strdtcolumn + ","
                            End If
                        End If
                        strdtcolumn = ""
                    Next
                    If sumfields.EndsWith(",") Then
                        sumfields = sumfields.Remove(sumfields.Length - 1)
                    End If
                    If strWhereclasues.EndsWith(",") Then
                        strWhereclasues = strWhereclasues.Remove(strWhereclasues.Length - 1)
                    End If

                    strWhereclasues = " GROUP BY " + strWhereclasues
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "Creating listHitsSummary columns", ex.Message)
                Finally
                    If Not da Is Nothing Then
                        da.Dispose()
                        da = Nothing
                    End If
                    If Not dt Is Nothing Then
                        dt.Dispose()
                        dt = Nothing
                    End If
                End Try
                Dim listHitsSummaryDataTable As DataTable = Nothing

                ' Rows with an empty name or '_vti_bin' are excluded. Rows with a NULL List Name
                ' also drop out, because comparing NULL with <> is not true in SQL.
                strInsert = " SELECT " + sumfields + " FROM SiteMonthlyHitsTable WHERE [List Name]<>'' and [List Name]<>'_vti_bin' " + strWhereclasues

                listHitsSummaryDataTable = Data.OpenQuery(strInsert, _connection, "CalculateHitsSummary()", False)

                'replace the content of the monthly hits table with the summary rows
                Data.ExecuteQuery("Delete from SiteMonthlyHitsTable", _connection, "")
                If Not listHitsSummaryDataTable Is Nothing Then
                    If listHitsSummaryDataTable.Rows.Count > 0 Then
                        Dim bulkCopy As SqlBulkCopy = New SqlBulkCopy(_connection)
                        If (listHitsSummaryDataTable.Rows.Count > 1000) Then
                            bulkCopy.BatchSize = 1000
                        End If
                        bulkCopy.DestinationTableName = "SiteMonthlyHitsTable"

                        Dim listHitsTopicTblNames As New Dictionary(Of String, String)()
                        Dim cmdTopicTblFields As New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", _connection)
                        Dim drTopicTblFields As SqlDataReader = cmdTopicTblFields.ExecuteReader()
                        Try
                            While drTopicTblFields.Read()
                                If drTopicTblFields.GetString(0) IsNot Nothing Then
                                    listHitsTopicTblNames.Add(drTopicTblFields.GetString(0), drTopicTblFields.GetString(1))
                                End If
                            End While
                        Finally
                            If drTopicTblFields IsNot Nothing Then
                                DirectCast(drTopicTblFields, IDisposable).Dispose()
                            End If
                        End Try

                        For Each column As DataColumn In listHitsSummaryDataTable.Columns
                            ' Missing columns are added with the same type mapping as in
                            ' BulkCopyHitsIntoMonthlyTable, before the ordinal-based bulk copy.
                            If Not listHitsTopicTblNames.ContainsKey(column.ColumnName) Then
                                Dim colType As String
                                colType = "nvarchar(MAX)"
                                If column.DataType Is GetType(System.Int32) Then
                                    colType = "Int"
                                ElseIf column.DataType Is GetType(System.DateTime) Then
                                    colType = "datetime"
                                End If
                                Try
                                    Dim objSqlComm As New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & column.ColumnName & "]" & colType, _connection)
                                    objSqlComm.ExecuteNonQuery()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CalculateListHitsSummary()-sqlCopy Adding the Missing column-" & column.ColumnName)
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CalculateListHitsSummary()-sqlCopy Adding the Missing column failed-" & ex.Message)
                                End Try
                            End If
                        Next

                        bulkCopy.WriteToServer(listHitsSummaryDataTable)
                        bulkCopy.Close()
                        bulkCopy = Nothing
                    End If
                    listHitsSummaryDataTable.Dispose()
                    listHitsSummaryDataTable = Nothing
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GerSiteHitsSummaryCalculation()-Single Site", ex.Message)
        Finally
            If Not da Is Nothing Then
                da.Dispose()
                da = Nothing
            End If
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Loads the hits of one web through a SiteHitsCollector, then recurses into its subwebs when
    ''' _scopeMode is 1. Scopes 2 and 3 report progress for a single item. Any other scope records
    ''' the table the collector filled in _webTableNames for a later merge.
    ''' </summary>
    Private Sub ProcessWebHits(ByVal objWeb As SPWeb, ByVal blnIsFromFind509 As Boolean)
        ' After any error the handler logs it and resumes at the statement following the failing
        ' one, so a failure inside a block does not abort the walk.
        On Error GoTo errHandle
        If Not objWeb Is Nothing Then
            ' Webs that CommonFunctions2.IsValidUrl rejects skip loading, but their subwebs are
            ' still visited below.
            If CommonFunctions2.IsValidUrl(objWeb.Url, _daysRangeLocked, False, Nothing) Then
                Dim lastRowIndex As Integer = 0
                Dim tblname As String = ""

                Dim objSitehits As CommonFunctions2.SiteHitsCollector

                If _scopeMode = 3 Or _scopeMode = 2 Then
                    If _scopeMode = 3 Then
                        RaiseProgress("Retrieving " & _reportLabel & " information for '" & _currentItemName & "'", 0)
                        objSitehits = New CommonFunctions2.SiteHitsCollector(objWeb.Url, lastRowIndex, "Old", _scopeMode, _connection, blnIsFromFind509, _currentItemName)
                    Else
                        ' This changes the shared field, not a local copy, so from here on the run
                        ' treats scope 2 as 3. The branch below then reports progress instead of
                        ' recording a table name.
                        _scopeMode = 3
                        RaiseProgress("Retrieving " & _reportLabel & " information for '" & _web.Title & "'", 0)
                        objSitehits = New CommonFunctions2.SiteHitsCollector(objWeb.Url, lastRowIndex, "Old", _scopeMode, _connection, blnIsFromFind509)
                    End If
                Else
                    objSitehits = New CommonFunctions2.SiteHitsCollector(objWeb.Url, lastRowIndex, "Old", _scopeMode, _connection, blnIsFromFind509)
                End If
                tblname = objSitehits.LoadHitsTable()
                ' The daily hits table is dropped after each load, so each web's collector begins
                ' without one.
                DataTableOperations.DropRequestedTable(_connection, "SiteDailyHitsTable")
                If Not _scopeMode = 3 Then
                    If Not String.IsNullOrEmpty(tblname) Then
                        If Not _webTableNames.ContainsKey(objWeb.Url) Then
                            _webTableNames.Add(objWeb.Url, tblname)
                        End If
                    End If
                Else
                    If String.IsNullOrEmpty(_currentItemName) Then
                        RaiseProgress("Retrieving " & _reportLabel & " information for '" & _web.Title & "'", 75)
                    Else
                        RaiseProgress("Retrieving " & _reportLabel & " information for '" & _currentItemName & "'", 75)
                    End If
                End If
                tblname = ""
                objSitehits = Nothing
            End If

            If _scopeMode = 1 Then
                If objWeb.Webs.Count > 0 Then
                    For Each subWeb As SPWeb In objWeb.Webs
                        _processedWebCount += 1
                        ' The check ensures a percentage is computed only when _totalWebCount is
                        ' at least 1. For example, 30 of 40 webs reports 75. Progress is not
                        ' raised at 97 percent or above.
                        If _totalWebCount >= _processedWebCount Then
                            If (_processedWebCount / _totalWebCount * 100) < 97 Then
                                RaiseProgress("Retrieving " & _reportLabel & " information for '" & subWeb.Title & "'", _
                                              CType(((_processedWebCount / _totalWebCount) * 100), Integer))
                            End If
                        End If
                        ProcessWebHits(subWeb, False)
                        subWeb.Dispose()
                    Next
                End If
            End If
        End If

        Exit Sub
errHandle:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ProcessMonthlyPageHitsInfo()", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs strQuery against each content database of the web's web application and merges all rows
    ''' into one returned DataTable. If there are no databases, the result is an empty table.
    ''' </summary>
    Private Function QueryContentDatabases(ByVal spWeb As SPWeb, ByVal strQuery As String, Optional ByVal listName As String = "") As DataTable
        Dim conString As String = ""
        Dim da As SqlDataAdapter = Nothing
        Dim SPChangeConn As SqlConnection = Nothing
        ' Assigning to the function name sets the return value, and the loop below adds to it as
        ' it goes.
        QueryContentDatabases = New DataTable
        Dim SPChangeTempDBEntries As New DataTable
        Dim spWebApp As SPWebApplication = Nothing

        On Error GoTo errHandle
        spWebApp = spWeb.Site.WebApplication
        If Not spWebApp Is Nothing Then
            If spWebApp.ContentDatabases.Count > 0 Then
                For Each contentDb As SPContentDatabase In spWebApp.ContentDatabases
                    conString = contentDb.DatabaseConnectionString
                    SPChangeConn = New SqlConnection(conString)
                    SPChangeConn.Open()
                    If Not SPChangeConn Is Nothing And SPChangeConn.State = ConnectionState.Open Then
                        da = New SqlDataAdapter(strQuery, SPChangeConn)

                        If Not da Is Nothing Then
                            ' Each database fills a fresh table, so Fill does not add rows on top
                            ' of those already merged from an earlier database.
                            da.Fill(SPChangeTempDBEntries)

                            If Not SPChangeTempDBEntries Is Nothing Then
                                ' Merge with preserveChanges True keeps the rows already gathered
                                ' when a later table supplies rows with the same key.
                                QueryContentDatabases.Merge(SPChangeTempDBEntries, True)
                                SPChangeTempDBEntries = New DataTable
                            End If
                            da = Nothing
                            SPChangeConn.Close()
                            SPChangeConn = Nothing
                        End If
                    End If
                    conString = ""
                Next
            End If
        End If
        Exit Function
errHandle:
        ' After logging, Resume Next continues with the next statement, so one unreachable
        ' database does not stop the loop over the others.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSPChangeDataFromContentDatabases", CStr(Err.Number) & vbTab & Err.Description, spWeb.Url, " query: " & strQuery)
        Resume Next
    End Function

End Class
