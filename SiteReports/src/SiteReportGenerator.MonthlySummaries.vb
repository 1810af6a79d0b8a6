' Turns raw usage rows for one SharePoint web into monthly summaries and merges per-site monthly
' tables into one. The two Write methods read matching rows from the UsagePageHitsTable staging
' table and group them in an in-memory DataTable. The page method groups by page; the visitor
' method groups by page and user name. Each group gets running totals and one integer counter
' column per month seen. They then make the PageHitsMonthlyUsage table match those columns,
' bulk-copy the rows in, and delete the staging rows they consumed. PopulateAllMonthlyHitsTable
' separately combines the tables listed in _tableNamesByUrl into SiteMonthlyHitsTable and fills in
' each web's title.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Text

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter
    ''' <summary>
    ''' Keys are web URLs, which are passed to SPSite and matched against [Web URL]; values are
    ''' table names. PopulateAllMonthlyHitsTable reads every entry, then drops every table named
    ''' here.
    ''' </summary>
    Dim _tableNamesByUrl As Hashtable

    ''' <summary>
    ''' Takes ownership of web and always disposes it in Finally, so callers must not use it
    ''' afterwards. On success, the staging rows for this web and its subsites end up summarized in
    ''' PageHitsMonthlyUsage and are then deleted. Any exception is only logged; the delete step is
    ''' then skipped, so the staging rows stay for a later run.
    ''' </summary>
    Private Sub WriteMonthlyPageHitsSummary(ByVal web As SPWeb)
        Try

            Dim weburl As String
            Dim webTitle As String
            Dim worktable As DataTable
            Dim colPK As DataColumn()
            Dim dcPK As DataColumn
            Dim dr As DataRow

            Dim query As String = String.Empty

            RaiseFireEvent("Retrieving details for '" & web.Title & "'", 0)
            Dim listofcolumnadded As New List(Of String)

            ' listofcolumnadded mirrors the worktable's columns in order. The first five entries
            ' are fixed, and month columns are appended as they appear. Both the CREATE statement
            ' and the bulk-copy mappings are built from it.
            worktable = New DataTable("Worktable")
            worktable.Columns.Add("Web Url", System.Type.GetType("System.String"))
            worktable.Columns.Add("Web Title", System.Type.GetType("System.String"))
            ReDim colPK(1)
            dcPK = New DataColumn
            dcPK.DataType = System.Type.GetType("System.String")
            dcPK.ColumnName = "Page URL"
            worktable.Columns.Add(dcPK)
            colPK(0) = dcPK
            listofcolumnadded.Add("Web URL")
            listofcolumnadded.Add("Web Title")
            listofcolumnadded.Add("Page URL")
            worktable.Columns.Add("Last Accessed Date", System.Type.GetType("System.DateTime"))
            worktable.Columns.Add("Total Hits", System.Type.GetType("System.Int32"))
            listofcolumnadded.Add("Last Accessed Date")
            listofcolumnadded.Add("Total Hits")
            ' Page URL is the key, so Rows.Find below returns the existing row for a page and
            ' repeated staging rows for that page fold into one summary row.
            worktable.PrimaryKey = colPK

            weburl = web.Url
            webTitle = web.Title
            ' One connection serves the read, the schema changes, the bulk copy and the delete.
            ' All of them run in sequence on it, and each reader is disposed before the next
            ' command runs.
            Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                Dim serverrelativeUrl As String = web.ServerRelativeUrl
                Using insertCmd As New SqlCommand("Select * from UsagePageHitsTable" & Common.TaskTableName & " where url = @web or url like @url escape '\'  ", connection)
                    ' The path itself and every page below it match, including subsites, not a
                    ' sibling's path that only starts with the same text.
                    insertCmd.Parameters.AddWithValue("@web", serverrelativeUrl)
                    ' The LIKE pattern is read with backslash as its escape character, so the
                    ' value UrlsBelow returns must escape any literal wildcard characters that
                    ' way.
                    insertCmd.Parameters.AddWithValue("@url", UrlsBelow(serverrelativeUrl))
                    Using reader As SqlDataReader = insertCmd.ExecuteReader
                        ' Staging columns are read by position. Index 0 is the page URL, 2 is the
                        ' access time, and 3 is an integer hit count.
                        If reader.HasRows Then
                            While reader.Read
                                ' Find takes the key values in PrimaryKey order, here just the
                                ' page URL.
                                dr = worktable.Rows.Find(New Object() {reader.GetString(0)})
                                If dr Is Nothing Then
                                    ' Assigning the short date string back to a Date drops the
                                    ' time of day, so only the day is kept as the last access.
                                    Dim lastaccesseddate As Date = reader.GetDateTime(2).ToShortDateString()
                                    Dim monthhit As String = reader.GetDateTime(2).ToString("MM")
                                    Dim yearhit As String = reader.GetDateTime(2).ToString("yyyy")
                                    Dim monthname As String = CommonFunctions.SelectMonthName(monthhit)
                                    ' Month columns are created on demand and named by
                                    ' SelectMonthName's result for the "MM" month followed by the
                                    ' four-digit year. The default of 0 means rows that never saw
                                    ' that month carry 0 rather than DBNull.
                                    If Not worktable.Columns.Contains(monthname & yearhit) Then
                                        worktable.Columns.Add(monthname & yearhit, System.Type.GetType("System.Int32"))
                                        worktable.Columns(monthname & yearhit).DefaultValue = 0
                                        listofcolumnadded.Add(monthname & yearhit)
                                    End If
                                    ' The value array fills the first five columns in order. Month
                                    ' columns take their defaults, and then the current month's
                                    ' counter is set.
                                    Dim newRow As DataRow = worktable.Rows.Add(New Object() {weburl, webTitle, reader.GetString(0), lastaccesseddate.ToShortDateString, reader.GetInt32(3)})
                                    ' Month columns count staging rows, not hits: each row read
                                    ' adds 1 here, while its hit count goes to Total Hits.
                                    newRow(monthname & yearhit) = 1

                                Else
                                    Dim pageURL As String = reader.GetString(0)
                                    Dim totalhit As Integer = reader.GetInt32(3)

                                    Dim lastdate As Date = reader.GetDateTime(2).ToShortDateString()
                                    ' Keeps the later of the stored and incoming days. With a
                                    ' stored day later than the incoming one, the stored value
                                    ' wins. Otherwise the incoming day is used.
                                    If dr("Last Accessed Date").date > lastdate.Date Then
                                        lastdate = dr("Last Accessed Date")
                                    ElseIf dr("Last Accessed Date").date <= lastdate.Date Then
                                        lastdate = lastdate
                                    End If
                                    Dim month As String = reader.GetDateTime(2).ToString("MM")
                                    Dim yearhit As String = reader.GetDateTime(2).ToString("yyyy")

                                    Dim monthname As String = CommonFunctions.SelectMonthName(month)
                                    ' Worked example: a page already holding Total Hits 5 and a
                                    ' counter of 1 for this month, meeting a row with 3 hits, ends
                                    ' with Total Hits 8 and a counter of 2.
                                    If worktable.Columns.Contains(monthname & yearhit) Then
                                        dr.BeginEdit()
                                        dr("Total Hits") = dr("Total Hits") + (totalhit)
                                        dr("Last Accessed Date") = lastdate.ToShortDateString
                                        ' A month column added after this row was created leaves
                                        ' the row's cell as DBNull, so it is set to 0 before
                                        ' incrementing.
                                        If dr(monthname & yearhit) Is DBNull.Value Then dr(monthname & yearhit) = 0
                                        dr(monthname & yearhit) = dr(monthname & yearhit) + 1
                                        dr.EndEdit()
                                    Else
                                        ' First sighting of this month arrives on an existing page
                                        ' row. The column is added, and this row's counter starts
                                        ' at 1 while other rows get the default.
                                        worktable.Columns.Add(monthname & yearhit, System.Type.GetType("System.String"))
                                        worktable.Columns(monthname & yearhit).DefaultValue = 0
                                        listofcolumnadded.Add(monthname & yearhit)
                                        dr.BeginEdit()
                                        dr("Last Accessed Date") = lastdate.ToShortDateString
                                        dr("Total Hits") = dr("Total Hits") + (totalhit)
                                        dr(monthname & yearhit) = 1
                                        dr.EndEdit()
                                    End If
                                End If
                            End While
                        Else
                            ' With no staging rows, a single placeholder row is still written: the
                            ' web's own server-relative URL, no date and 0 hits. The web therefore
                            ' still appears in the summary.
                            worktable.Rows.Add(New Object() {weburl, webTitle, serverrelativeUrl, DBNull.Value, 0})
                        End If
                    End Using
                End Using
                query = String.Empty
                ' Column list for CREATE TABLE. The four text/date columns are fixed; entries from
                ' index 4 on (Total Hits and every month column) become integer default 0.
                query = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[Last Accessed Date] Datetime,"

                Dim i As Integer
                For i = 4 To listofcolumnadded.Count - 1
                    query = query + "[" & listofcolumnadded(i) & "] integer default 0 null   ,"
                Next
                ' Removes the trailing comma. The ") " appended next closes the parenthesis opened
                ' in the CREATE statement.
                query = query.Remove(query.LastIndexOf(","))
                query = query & ") "
                ' The table is created only when missing. An existing table may lack some of this
                ' run's month columns, and the loop below adds those.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "PageHitsMonthlyUsage" & Common.TaskTableName, "") = False Then
                    Using createCmd As New SqlCommand("Create table PageHitsMonthlyUsage" & Common.TaskTableName & "( " & query & "", connection)
                        createCmd.ExecuteNonQuery()
                    End Using
                End If
                Dim updatedlist As New List(Of String)
                ' Lists the current column names of the destination table. The joins to index
                ' metadata do not filter anything; only c.name is read.
                Dim getCommand As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                getCommand = getCommand & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                getCommand = getCommand & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                getCommand = getCommand & "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"

                Using lstcmd As New SqlCommand(getCommand, connection)
                    Using reader As SqlDataReader = lstcmd.ExecuteReader()
                        While reader.Read
                            updatedlist.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                ' Iterates a copy because listofcolumnadded may be appended to inside the loop,
                ' and a List cannot change while being enumerated.
                Dim wkList As New List(Of String)(listofcolumnadded)
                For Each col As String In wkList
                    If updatedlist.Contains(col) = False Then
                        If listofcolumnadded.Contains(col) = False Then
                            listofcolumnadded.Add(col)
                        End If
                        ' Every local column the table lacks is added as integer default 0, so
                        ' existing rows read 0 for a newly seen month.
                        Using alterCmd As New SqlCommand("Alter table PageHitsMonthlyUsage" & Common.TaskTableName & " add  [" & col & "] integer default 0 null ", connection)
                            alterCmd.ExecuteNonQuery()
                        End Using
                    End If
                Next

                ' Each mapping uses the same name on both sides, so worktable column names must
                ' match destination column names.
                Using bulkTask As New SqlBulkCopy(connection)
                    ' A timeout of 0 removes the time limit for the bulk copy.
                    bulkTask.BulkCopyTimeout = 0
                    For Each column As String In listofcolumnadded
                        bulkTask.ColumnMappings.Add(New SqlBulkCopyColumnMapping(column, column))
                    Next
                    ' Batch size equal to the row count sends all rows in one batch.
                    bulkTask.BatchSize = worktable.Rows.Count
                    bulkTask.DestinationTableName = "PageHitsMonthlyUsage" & Common.TaskTableName & ""
                    bulkTask.WriteToServer(worktable)
                    bulkTask.Close()
                End Using
                ' The delete uses the same URL predicate as the initial SELECT, so it removes
                ' exactly the rows that fed this summary, plus any matching rows written in
                ' between.
                worktable.Rows.Clear()
                Using deleteCmd As New SqlCommand("Delete from UsagePageHitsTable" & Common.TaskTableName & " where url = @web or url like @url escape '\'  ", connection)
                    deleteCmd.Parameters.AddWithValue("@web", serverrelativeUrl)
                    deleteCmd.Parameters.AddWithValue("@url", UrlsBelow(serverrelativeUrl))
                    deleteCmd.ExecuteNonQuery()
                End Using
            End Using
        Catch err As Exception
            ' The log entry carries the name "WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog()",
            ' so log searches for this method need that text.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog()", err.Message)
        Finally
            ' Disposal happens on success and failure alike, which is why the caller hands the web
            ' over.
            web.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as WriteMonthlyPageHitsSummary, but rows are keyed by page URL and user name, so
    ''' each visitor of a page gets its own summary row. It writes to the same PageHitsMonthlyUsage
    ''' table and adds a UserName column there when it is missing. Ownership of web passes to this
    ''' method, which disposes it in Finally.
    ''' </summary>
    Private Sub WriteMonthlySiteVisitorsSummary(ByVal web As SPWeb)
        Try
            Dim weburl As String
            Dim webTitle As String
            Dim worktable As DataTable
            Dim colPK As DataColumn()
            Dim dcPK As DataColumn
            Dim dr As DataRow

            Dim query As String = String.Empty

            RaiseFireEvent("Retrieving details for '" & web.Title & "'", 0)

            Dim listofcolumnadded As New List(Of String)

            worktable = New DataTable("Worktable")
            worktable.Columns.Add("Web Url", System.Type.GetType("System.String"))
            worktable.Columns.Add("Web Title", System.Type.GetType("System.String"))
            ' Page URL and UserName form a composite key; Find below must pass them in that order.
            ReDim colPK(2)
            dcPK = New DataColumn
            dcPK.DataType = System.Type.GetType("System.String")
            dcPK.ColumnName = "Page URL"
            worktable.Columns.Add(dcPK)
            colPK(0) = dcPK
            dcPK = New DataColumn
            dcPK.DataType = System.Type.GetType("System.String")
            dcPK.ColumnName = "UserName"
            worktable.Columns.Add(dcPK)
            colPK(1) = dcPK
            listofcolumnadded.Add("Web URL")
            listofcolumnadded.Add("Web Title")
            listofcolumnadded.Add("Page URL")
            worktable.Columns.Add("Last Accessed Date", System.Type.GetType("System.DateTime"))
            worktable.Columns.Add("Total Hits", System.Type.GetType("System.Int32"))
            listofcolumnadded.Add("UserName")
            listofcolumnadded.Add("Last Accessed Date")
            listofcolumnadded.Add("Total Hits")
            worktable.PrimaryKey = colPK

            weburl = web.Url
            webTitle = web.Title
            Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                Dim serverrelativeUrl As String = web.ServerRelativeUrl
                Using insertCmd As New SqlCommand("Select * from UsagePageHitsTable" & Common.TaskTableName & " where url = @web or url like @url escape '\'  ", connection)
                    insertCmd.Parameters.AddWithValue("@web", serverrelativeUrl)
                    insertCmd.Parameters.AddWithValue("@url", UrlsBelow(serverrelativeUrl))
                    Using reader As SqlDataReader = insertCmd.ExecuteReader
                        Dim strPage As String = String.Empty
                        While reader.Read
                            strPage = reader.GetString(0)
                            Dim strUserName As String = reader.GetString(1)

                            ' Staging index 1 holds the user name here; indexes 2 and 3 are the
                            ' access time and hit count as in the page variant.
                            dr = worktable.Rows.Find(New Object() {strPage, strUserName})
                            If dr Is Nothing Then
                                strPage = reader.GetString(0)
                                strUserName = reader.GetString(1)

                                Dim lastaccesseddate As Date = reader.GetDateTime(2).ToShortDateString()

                                Dim monthhit As String = reader.GetDateTime(2).ToString("MM")
                                Dim yearhit As String = reader.GetDateTime(2).ToString("yyyy")
                                Dim monthname As String = CommonFunctions.SelectMonthName(monthhit)
                                If Not worktable.Columns.Contains(monthname & yearhit) Then
                                    worktable.Columns.Add(monthname & yearhit, System.Type.GetType("System.Int32"))

                                    worktable.Columns(monthname & yearhit).DefaultValue = 0
                                    listofcolumnadded.Add(monthname & yearhit)
                                End If
                                ' Six values fill the fixed columns in order, including UserName
                                ' at position 3. The month counter starts at 1 for this row.
                                Dim newRow As DataRow = worktable.Rows.Add(New Object() {weburl, webTitle, strPage, strUserName, lastaccesseddate.ToShortDateString, reader.GetInt32(3)})
                                newRow(monthname & yearhit) = 1
                            Else
                                strPage = reader.GetString(0)
                                strUserName = reader.GetString(1)
                                Dim totalhit As Integer = reader.GetInt32(3)
                                Dim lastdate As Date = reader.GetDateTime(2).ToShortDateString()
                                If dr("Last Accessed Date").date > lastdate.Date Then
                                    lastdate = dr("Last Accessed Date")
                                ElseIf dr("Last Accessed Date").date <= lastdate.Date Then
                                    lastdate = lastdate
                                End If
                                Dim month As String = reader.GetDateTime(2).ToString("MM")
                                Dim yearhit As String = reader.GetDateTime(2).ToString("yyyy")

                                Dim monthname As String = CommonFunctions.SelectMonthName(month)
                                If worktable.Columns.Contains(monthname & yearhit) Then
                                    dr.BeginEdit()
                                    dr("Total Hits") = dr("Total Hits") + (totalhit)
                                    dr("Last Accessed Date") = lastdate.ToShortDateString
                                    If dr(monthname & yearhit) Is DBNull.Value Then dr(monthname & yearhit) = 0
                                    dr(monthname & yearhit) = dr(monthname & yearhit) + 1
                                    dr.EndEdit()
                                Else
                                    worktable.Columns.Add(monthname & yearhit, System.Type.GetType("System.String"))

                                    worktable.Columns(monthname & yearhit).DefaultValue = 0
                                    listofcolumnadded.Add(monthname & yearhit)
                                    dr.BeginEdit()
                                    dr("Last Accessed Date") = lastdate.ToShortDateString
                                    dr("Total Hits") = dr("Total Hits") + (totalhit)
                                    dr(monthname & yearhit) = 1
                                    dr.EndEdit()
                                End If
                            End If
                        End While
                    End Using
                End Using

                query = String.Empty
                ' UserName is declared as text here, so integer columns start at index 5 of
                ' listofcolumnadded: Total Hits and then the month columns.
                query = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[UserName] nvarchar(max),[Last Accessed Date] Datetime,"

                Dim i As Integer
                For i = 5 To listofcolumnadded.Count - 1
                    query = query + "[" & listofcolumnadded(i) & "] integer default 0 null   ,"
                Next
                query = query.Remove(query.LastIndexOf(","))
                query = query & ") "
                ' When the page summary created the table first, it has no UserName column; the
                ' alter loop below supplies it.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "PageHitsMonthlyUsage" & Common.TaskTableName, "") = False Then
                    Using createCmd As New SqlCommand("Create table PageHitsMonthlyUsage" & Common.TaskTableName & "( " & query & "", connection)
                        createCmd.ExecuteNonQuery()
                    End Using
                End If
                Dim updatedlist As New List(Of String)
                Dim getCommand As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                getCommand = getCommand & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                getCommand = getCommand & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                getCommand = getCommand & "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"

                Using lstcmd As New SqlCommand(getCommand, connection)
                    Using reader As SqlDataReader = lstcmd.ExecuteReader()
                        While reader.Read
                            updatedlist.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                Dim wkList As New List(Of String)(listofcolumnadded)
                For Each col As String In wkList
                    If updatedlist.Contains(col) = False Then
                        If listofcolumnadded.Contains(col) = False Then
                            listofcolumnadded.Add(col)
                        End If
                        ' UserName is the only column added as nullable text; every other missing
                        ' column is added as integer default 0.
                        Using alterCmd As New SqlCommand("Alter table PageHitsMonthlyUsage" & Common.TaskTableName & " add  [" & col & "] " & If(col = "UserName", "nvarchar(max) null ", "integer default 0 null "), connection)
                            alterCmd.ExecuteNonQuery()
                        End Using
                    End If
                Next

                Using bulkTask As New SqlBulkCopy(connection)
                    bulkTask.BulkCopyTimeout = 0
                    For Each column As String In listofcolumnadded
                        bulkTask.ColumnMappings.Add(New SqlBulkCopyColumnMapping(column, column))
                    Next
                    bulkTask.BatchSize = worktable.Rows.Count
                    bulkTask.DestinationTableName = "PageHitsMonthlyUsage" & Common.TaskTableName & ""
                    bulkTask.WriteToServer(worktable)
                    bulkTask.Close()
                End Using
                worktable.Rows.Clear()
                ' Deletes the consumed staging rows. If the page summary also runs for this web,
                ' it must run before this or it will find nothing to summarize.
                Using deleteCmd As New SqlCommand("Delete from UsagePageHitsTable" & Common.TaskTableName & " where url = @web or url like @url escape '\'  ", connection)
                    deleteCmd.Parameters.AddWithValue("@web", serverrelativeUrl)
                    deleteCmd.Parameters.AddWithValue("@url", UrlsBelow(serverrelativeUrl))
                    deleteCmd.ExecuteNonQuery()
                End Using
            End Using
        Catch err As Exception
            ' The log entry uses the name "WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog()".
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog()", err.Message)
        Finally
            web.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Folds every table listed in _tableNamesByUrl into SiteMonthlyHitsTable, drops those source
    ''' tables, and then stamps each row with its web's title. Per-site failures in the title step
    ''' are silently ignored; anything else is logged.
    ''' </summary>
    Private Sub PopulateAllMonthlyHitsTable()
        Try
            Dim chk As Integer = 0
            Dim web As SPWeb
            Dim strTableName As String
            Dim e As Exception
            Dim strWebTitle As String
            ' A null or empty map leaves SiteMonthlyHitsTable untouched and drops nothing.
            If Not _tableNamesByUrl Is Nothing Then
                If _tableNamesByUrl.Keys.Count > 0 Then
                    For Each key As String In _tableNamesByUrl.Keys
                        strTableName = ""
                        strTableName = _tableNamesByUrl(key)
                        'Get all the entries into SiteMonthlyHitsTable
                        If chk = 0 Then
                            ' While chk is 0, keys with an empty name or a missing table are
                            ' skipped. The next key then tries to seed SiteMonthlyHitsTable
                            ' instead.
                            If String.IsNullOrEmpty(strTableName) = False Then
                                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(DbConnection, strTableName, "PopulateAllMonthlyHitsTableEntries()") = True Then
                                    ' SELECT INTO creates SiteMonthlyHitsTable with the columns
                                    ' and rows of the first existing table. Hashtable enumeration
                                    ' order is not defined, so which table seeds it can vary.
                                    Dim siteMonthlyHitsInsertCmd As String = "Select * into SiteMonthlyHitsTable from " + strTableName
                                    Pelvera.PELMEDOR.Data.ExecuteQuery(siteMonthlyHitsInsertCmd, DbConnection, "PopulateAllMonthlyHitsTableEntries()")
                                    ' Once seeded, every later key is merged into the existing
                                    ' table rather than creating it.
                                    chk = 1
                                End If
                            End If
                        Else
                            ' Later tables are merged only if the seed step actually created
                            ' SiteMonthlyHitsTable.
                            If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(DbConnection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") = True Then
                                PopulateMonthlyHitsTable(strTableName)
                            End If
                        End If
                    Next
                    ' All listed tables are dropped after the merge, including ones that were
                    ' skipped, so their data is gone whether or not it was copied.
                    For Each key As String In _tableNamesByUrl.Keys
                        DataTableOperations.DropRequestedTable(DbConnection, _tableNamesByUrl(key))
                    Next

                    'here we will add the web title
                    If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(DbConnection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") = True Then
                        ' The title column is added after merging, so the merged tables never need
                        ' a matching column for it.
                        Pelvera.PELMEDOR.Data.ExecuteQuery("alter table SiteMonthlyHitsTable add [Web Title] nVarchar(500)", DbConnection, "PopulateAllMonthlyHitsTableEntries()-create Web Title column")
                        Try
                            For Each key As String In _tableNamesByUrl.Keys
                                Try
                                    ' Each key is opened as a site URL. A failure for one key,
                                    ' such as an unreachable site, falls to the empty Catch and
                                    ' moves on to the next key.
                                    Using site As New SPSite(key)
                                    web = site.OpenWeb
                                    Try
                                        strWebTitle = ""
                                        strWebTitle = web.Title
                                        ' An empty title leaves that web's rows with a null [Web
                                        ' Title].
                                        If String.IsNullOrEmpty(strWebTitle) = False Then
                                            ' The title and URL are inserted into the statement
                                            ' text through StringFormat.Quotes rather than as
                                            ' parameters. Only rows whose [Web URL] equals the map
                                            ' key exactly are updated.
                                            Pelvera.PELMEDOR.Data.ExecuteQuery("Update SiteMonthlyHitsTable set [Web Title]=" + StringFormat.Quotes(strWebTitle) + " where [Web URL]=" + StringFormat.Quotes(key), DbConnection, "PopulateAllMonthlyHitsTableEntries()")
                                        End If
                                    Finally
                                        ' OpenWeb returns a web the caller must dispose; the
                                        ' surrounding Using disposes only the site.
                                        If Not web Is Nothing Then web.Dispose()
                                    End Try
                                    End Using
                                Catch e
                                End Try
                            Next
                        Catch e
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only failures outside the title loop reach this log. Errors inside it are discarded
            ' by the empty Catch blocks.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "PopulateAllMonthlyHitsTableEntries()", ex.Message)
        End Try
    End Sub
End Class
