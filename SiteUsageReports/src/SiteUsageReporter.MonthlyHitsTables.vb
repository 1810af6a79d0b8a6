' Rolls raw SharePoint page-hit records up into per-month SQL tables and then merges them into one
' summary table. WritePageHitsForWeb reads the raw hit rows for one web and the URLs below it. It
' folds them into one row per page and user, with a hit total and one integer column per month,
' and bulk-copies them into a per-task table whose schema grows as new months appear, then deletes
' the raw rows it read. PopulateMonthlyHitsTable combines the tables named in _resultsByUrl into
' SiteMonthlyHitsTable, using CopyTableToMonthlyHits for every table after the first, drops those
' tables and fills in web titles from SharePoint. CalculateSiteHitsSummary2 works on
' SiteMonthlyHitsTable as that method leaves it, collapsing it to one row per distinct set of text
' values and summing every integer column.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.Text.StringFormat

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "Site Hits Summary"

    ''' <summary>
    ''' Takes ownership of the web: the Finally block disposes it whatever happens, so callers must
    ''' not use it afterwards. Errors are logged and not rethrown; a failure before the final delete
    ''' leaves the raw rows in the source table.
    ''' </summary>
    Private Sub WritePageHitsForWeb(ByVal spCurrentweb As SPWeb)
        Try
            ' logCaptured is local and starts False, so the progress message is posted once on
            ' every call.
            Dim logCaptured As Boolean = False
            If logCaptured = False Then
                UpdateProgressStatus2("Retrieving details for '" + spCurrentweb.Title + "'", 0)
                logCaptured = True

            End If
            ' ColumnsNameList is the ordered list of destination column names. Order matters: the
            ' CREATE TABLE builder below treats the first five entries as fixed and every entry
            ' from index 5 (Total Hits, then the month columns) as an integer column.
            Dim ColumnsNameList As List(Of String) = New List(Of String)()

            Dim pageHitsTable As New DataTable("Worktable")

            pageHitsTable.Columns.Add("Web Url", Type.GetType("System.String"))
            pageHitsTable.Columns.Add("Web Title", Type.GetType("System.String"))

            ' The key is Page URL plus UserName, so Rows.Find below merges every raw record for
            ' the same page and user into one row.
            Dim pk(2) As DataColumn
            Dim pageUrlColumn As New DataColumn()
            pageUrlColumn.DataType = Type.GetType("System.String")
            pageUrlColumn.ColumnName = "Page URL"
            pageHitsTable.Columns.Add(pageUrlColumn)
            pk(0) = pageUrlColumn

            Dim userNameColumn As New DataColumn()
            userNameColumn.DataType = Type.GetType("System.String")
            userNameColumn.ColumnName = "UserName"
            pageHitsTable.Columns.Add(userNameColumn)
            pk(1) = userNameColumn

            ColumnsNameList.Add("Web URL")
            ColumnsNameList.Add("Web Title")
            ColumnsNameList.Add("Page URL")

            pageHitsTable.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))
            pageHitsTable.Columns.Add("Total Hits", Type.GetType("System.Int32"))

            ColumnsNameList.Add("UserName")
            ColumnsNameList.Add("Last Accessed Date")
            ColumnsNameList.Add("Total Hits")

            pageHitsTable.PrimaryKey = pk

            Dim WebURL As String = spCurrentweb.Url
            Dim WebTitle As String = spCurrentweb.Title

            ' One connection serves the read, the schema changes, the bulk copy and the delete.
            ' Each reader's Using block ends before the next command runs on it.
            Using tempConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")

                Dim tempSiteURL As String = spCurrentweb.ServerRelativeUrl

                ' Selects rows whose url is the web's own server-relative URL, or matches the LIKE
                ' pattern UrlsBelow builds from it, with backslash as the LIKE escape character.
                ' The delete at the end reuses the same filter.
                Using selectCmd As New SqlCommand("Select * from UsagePageHitsTable" & Common.TaskTableName & " where url = @site or url like @url escape '\'  ", tempConnection)
                    selectCmd.Parameters.AddWithValue("@site", tempSiteURL)
                    selectCmd.Parameters.AddWithValue("@url", UrlsBelow(tempSiteURL))
                    Using datareader As SqlDataReader = selectCmd.ExecuteReader()

                        Dim pageURL As String = String.Empty
                        Dim userName As String

                        ' Reader columns are read by position: 0 page URL, 1 user name, 2 access
                        ' time, 3 hit count.
                        While datareader.Read

                            pageURL = datareader.GetString(0)
                            userName = datareader.GetString(1)

                            Dim currentPageRow As DataRow = pageHitsTable.Rows.Find(New Object(1) {pageURL, userName})
                            If currentPageRow Is Nothing Then
                                pageURL = datareader.GetString(0)
                                userName = datareader.GetString(1)
                                ' Round-tripping through a short date string drops the time of
                                ' day, so Last Accessed Date holds only a date.
                                Dim accessDateTime As DateTime = CDate(datareader.GetDateTime(2).ToShortDateString)

                                ' The month column is named by CommonFunctions.SelectMonthName
                                ' applied to the two-digit month, followed by the four-digit year.
                                ' A record from a month not yet seen adds that column to the
                                ' table.
                                Dim month As String = datareader.GetDateTime(2).ToString("MM")
                                Dim year As String = datareader.GetDateTime(2).ToString("yyyy")
                                Dim monthName As String = CommonFunctions.SelectMonthName(month)

                                If pageHitsTable.Columns.Contains(monthName + year) Then

                                Else
                                    pageHitsTable.Columns.Add(monthName + year, Type.GetType("System.Int32"))
                                    pageHitsTable.Columns(monthName + year).DefaultValue = 0

                                    ColumnsNameList.Add(monthName + year)
                                End If

                                ' Total Hits starts at this record's hit count, but the month
                                ' column starts at 1, so month columns count records per page and
                                ' user, not hits. For example, two records in one month with hits
                                ' 4 and 6 give Total Hits 10 and a month value of 2.
                                Dim newPageRow As DataRow = pageHitsTable.Rows.Add(WebURL, WebTitle, pageURL, _
                                userName, accessDateTime.ToShortDateString, datareader.GetInt32(3))
                                newPageRow(monthName + year) = 1
                            Else
                                pageURL = datareader.GetString(0)
                                userName = datareader.GetString(1)
                                Dim TotalHits As Integer = datareader.GetInt32(3)

                                ' Despite the variable's name, these branches keep the later of
                                ' the stored date and this record's date. For example, a stored
                                ' 10th and a record on the 7th leaves the 10th.
                                Dim leastDate As DateTime = CDate(datareader.GetDateTime(2).ToShortDateString)
                                If currentPageRow("Last Accessed Date").date > leastDate.Date Then
                                    leastDate = CDate(currentPageRow("Last Accessed Date"))
                                ElseIf currentPageRow("Last Accessed Date").date <= leastDate.Date Then
                                    leastDate = leastDate
                                End If

                                Dim month As String = datareader.GetDateTime(2).ToString("MM")
                                Dim year As String = datareader.GetDateTime(2).ToString("yyyy")
                                Dim monthName As String = CommonFunctions.SelectMonthName(month)

                                If pageHitsTable.Columns.Contains(monthName + year) Then
                                    currentPageRow.BeginEdit()

                                    currentPageRow("Total Hits") += TotalHits
                                    currentPageRow("Last Accessed Date") = leastDate.ToShortDateString
                                    ' DefaultValue is set after the column is added, so rows that
                                    ' existed before then hold DBNull in it. This treats DBNull as
                                    ' 0 before adding 1.
                                    If currentPageRow(monthName + year) Is DBNull.Value Then
                                        currentPageRow(monthName + year) = 0
                                    End If

                                    currentPageRow(monthName + year) += 1
                                    currentPageRow.EndEdit()
                                Else

                                    ' This record is the first from its month, and it belongs to a
                                    ' page and user already in the table: the column is created
                                    ' and this row's count starts at 1.
                                    pageHitsTable.Columns.Add(monthName + year, Type.GetType("System.String"))
                                    pageHitsTable.Columns(monthName + year).DefaultValue = 0
                                    ColumnsNameList.Add(monthName + year)
                                    currentPageRow.BeginEdit()
                                    currentPageRow("Last Accessed Date") = leastDate.ToShortDateString

                                    currentPageRow("Total Hits") += TotalHits

                                    currentPageRow(monthName + year) = 1

                                    currentPageRow.EndEdit()
                                End If


                            End If

                        End While

                    End Using

                End Using

                ' Builds the column list for CREATE TABLE. The five leading columns are spelled
                ' out with fixed SQL types.
                Dim columnString As String = String.Empty
                columnString = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[UserName] nvarchar(max),[Last Accessed Date] Datetime,"
                Dim temp As Integer
                ' Starts at index 5 to skip the five columns already written, so Total Hits and
                ' every month column become integer default 0. For seven names, only indices 5 and
                ' 6 are appended.
                For temp = 5 To ColumnsNameList.Count - 1
                    columnString += "[" + ColumnsNameList(temp) + "] integer default 0 null   ,"
                Next
                ' Cuts the trailing comma and the spaces after it, then closes the parenthesis
                ' opened in the CREATE TABLE text.
                columnString = columnString.Remove((columnString.LastIndexOf(",")))
                columnString += ") "

                ' The table is created only when it is missing. After that, new month columns
                ' reach it through the ALTER loop below.
                If Not Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(tempConnection, "PageHitsMonthlyUsage" & Common.TaskTableName, "") Then
                    Using CreateTable As SqlCommand = New SqlCommand("Create table PageHitsMonthlyUsage" & Common.TaskTableName & "( " & columnString & "", tempConnection)
                        CreateTable.ExecuteNonQuery()
                    End Using
                End If

                Dim TableColumnList As List(Of String) = New List(Of String)()
                ' Lists the columns that already exist in the destination. The index joins can
                ' repeat a name, which is harmless because the list is only used with Contains.
                Dim TableColumnQuery As String = "SELECT  c.name 'Column Name' FROM sys.columns c " & _
                            "INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                TableColumnQuery += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                TableColumnQuery += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                TableColumnQuery += "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"
                Using columnsCommand As New SqlCommand(TableColumnQuery, tempConnection)
                    Using datareader As SqlDataReader = columnsCommand.ExecuteReader()
                        While datareader.Read()
                            TableColumnList.Add(datareader.GetString(0))
                        End While
                    End Using
                End Using

                ' Enumerates a snapshot, so the loop body can add to ColumnsNameList without
                ' invalidating the enumerator.
                Dim tempColumnList As List(Of String) = New List(Of String)(ColumnsNameList)
                'compare the New added columns with the Existing Table Structure and Modify the Table(Add the New Column)
                For Each column As String In tempColumnList
                    If Not TableColumnList.Contains(column) Then

                        If Not ColumnsNameList.Contains(column) Then
                            ColumnsNameList.Add(column)
                        End If
                        ' Every missing column is added as a nullable integer with default 0, the
                        ' shape the month columns need.
                        Using AddColumnCommand As SqlCommand = New SqlCommand("Alter table PageHitsMonthlyUsage" & Common.TaskTableName & " add [" & column & "] integer default 0 null ", tempConnection)
                            AddColumnCommand.ExecuteNonQuery()
                        End Using
                    End If
                Next

                ' A timeout of 0 removes the time limit, and the batch size equal to the row count
                ' sends the rows as one batch. Mappings are by name, so the DataTable's column
                ' order need not match the table's.
                Using copyObject As New SqlBulkCopy(tempConnection)
                    copyObject.BulkCopyTimeout = 0
                    For Each columnName As String In ColumnsNameList

                        copyObject.ColumnMappings.Add(New SqlBulkCopyColumnMapping(columnName, columnName))
                    Next

                    copyObject.BatchSize = pageHitsTable.Rows.Count

                    copyObject.DestinationTableName = "PageHitsMonthlyUsage" & Common.TaskTableName & ""

                    copyObject.WriteToServer(pageHitsTable)
                    copyObject.Close()
                End Using

                ' The rows are cleared and the raw records deleted only after WriteToServer has
                ' returned. An exception earlier skips the delete, so those hits stay in the
                ' source table.
                pageHitsTable.Rows.Clear()

                Using deleteCmd As New SqlCommand("Delete from UsagePageHitsTable" & Common.TaskTableName & " where url = @site or url like @url escape '\'  ", tempConnection)
                    deleteCmd.Parameters.AddWithValue("@site", tempSiteURL)
                    deleteCmd.Parameters.AddWithValue("@url", UrlsBelow(tempSiteURL))
                    deleteCmd.ExecuteNonQuery()
                End Using

            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog()", ex.Message)
        Finally
            spCurrentweb.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' _resultsByUrl maps a web URL, which is also used to open an SPSite below, to the name of a
    ''' table holding that web's hits. Any exception is logged and swallowed.
    ''' </summary>
    Private Sub PopulateMonthlyHitsTable()
        Dim tempCount As Integer = 0
        Try
            ' With a null or empty dictionary nothing happens and SiteMonthlyHitsTable is not
            ' created.
            If Not _resultsByUrl Is Nothing AndAlso _resultsByUrl.Keys.Count > 0 Then

                For Each WebId As String In _resultsByUrl.Keys
                    Dim TableName As String = ""

                    TableName = _resultsByUrl(WebId)
                    ' tempCount records whether SiteMonthlyHitsTable exists yet. Until it does,
                    ' each entry's table is tried as the seed for SELECT INTO, which creates
                    ' SiteMonthlyHitsTable with that table's columns and rows. Later entries are
                    ' appended through CopyTableToMonthlyHits. If the first name is empty or its
                    ' table is missing, tempCount stays 0 and the second entry seeds the table.
                    If tempCount = 0 Then
                        If Not String.IsNullOrEmpty(TableName) Then
                            If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_dbConnection, TableName, "PopulateAllMonthlyHitsTableEntries()") Then
                                Pelvera.PELMEDOR.Data.ExecuteQuery("Select * into SiteMonthlyHitsTable from " + TableName, _dbConnection, "PopulateAllMonthlyHitsTableEntries()")
                            End If

                        End If
                    Else
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_dbConnection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") Then
                            CopyTableToMonthlyHits(TableName)
                        End If
                    End If

                    If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_dbConnection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") Then
                        tempCount = 1
                    End If
                Next
                ' Every source table is dropped after the merge loop, including one whose copy
                ' failed, because CopyTableToMonthlyHits only logs its errors.
                For Each WebId As String In _resultsByUrl.Keys
                    DataTableOperations.DropRequestedTable(_dbConnection, _resultsByUrl(WebId))

                Next

                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_dbConnection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") Then
                    ' Adds the title column, then opens each web and writes its current title to
                    ' every row whose [Web URL] equals the dictionary key. The key must therefore
                    ' be the same string stored in that column.
                    Pelvera.PELMEDOR.Data.ExecuteQuery("alter table SiteMonthlyHitsTable add [Web Title] nVarchar(500)", _dbConnection, "PopulateAllMonthlyHitsTableEntries()-create Web Title column")
                    Try
                        For Each WebUrl As String In _resultsByUrl.Keys
                            ' A web that cannot be opened or updated is skipped silently, so the
                            ' remaining webs still get their titles. Rows for a skipped web keep a
                            ' NULL title.
                            Try
                                Using spContentSite As New SPSite(WebUrl)
                                Dim spContentWeb As SPWeb = spContentSite.OpenWeb()
                                Using spContentWeb
                                    Dim webTitle As String = ""
                                    webTitle = spContentWeb.Title
                                    ' Empty titles are not written; those rows keep NULL.
                                    If Not String.IsNullOrEmpty(webTitle) Then
                                        Using updateCmd As New SqlCommand("Update SiteMonthlyHitsTable set [Web Title]=@title where [Web URL]=@url", _dbConnection)
                                            updateCmd.Parameters.AddWithValue("@title", webTitle)
                                            updateCmd.Parameters.AddWithValue("@url", WebUrl)
                                            updateCmd.ExecuteNonQuery()
                                        End Using
                                    End If

                                End Using
                                End Using
                            Catch ex As Exception

                            End Try

                        Next
                    Catch ex As Exception

                    End Try
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "PopulateAllMonthlyHitsTableEntries()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends every row of the named table to SiteMonthlyHitsTable. First it adds any source
    ''' columns the target lacks, which keeps month columns that only later webs have. Errors are
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub CopyTableToMonthlyHits(ByVal tableToCopyData As String)
        Dim sourceTable As DataTable = New DataTable()
        Dim sqlCopyObject As SqlBulkCopy = Nothing
        Try
            sqlCopyObject = New SqlBulkCopy(_dbConnection)
            ' Loads the whole source table into memory before copying.
            sourceTable = Pelvera.PELMEDOR.Data.OpenQuery("Select * from " & tableToCopyData, _dbConnection, "", False)
            sqlCopyObject.DestinationTableName = "SiteMonthlyHitsTable"
            Dim columnDictionary As New Dictionary(Of String, String)
            ' Collects the target's current column names, with their SQL type names, to find the
            ' columns that are missing.
            Dim columnsCommand As SqlCommand = New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", _dbConnection)
            Dim reader As SqlDataReader = columnsCommand.ExecuteReader()
            Using reader
                While reader.Read()
                    If reader.GetString(0) IsNot Nothing Then
                        columnDictionary.Add(reader.GetString(0), reader.GetString(1))
                    End If
                End While
            End Using
            ' Maps the column types as Integer to Int, DateTime to datetime, and everything else
            ' to nvarchar(MAX). A failed ALTER is logged and the loop goes on, so the bulk copy
            ' later has no destination for that column.
            For Each sourceColumn As DataColumn In sourceTable.Columns
                If Not columnDictionary.ContainsKey(sourceColumn.ColumnName) Then
                    Dim dataType As String = "nvarchar(MAX)"
                    If sourceColumn.DataType Is GetType(Integer) Then
                        dataType = "Int"
                    ElseIf sourceColumn.DataType Is GetType(DateTime) Then
                        dataType = "datetime"
                    End If
                    Try
                        Dim oSQLCommand As SqlCommand = New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & sourceColumn.ColumnName & "]" & dataType, _dbConnection)
                        oSQLCommand.ExecuteNonQuery()
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column-" & sourceColumn.ColumnName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column failed-" & ex.Message)
                    End Try
                End If
            Next
            If Not sourceTable Is Nothing Then
                If (sourceTable.Rows.Count > 0) Then
                    ' Above 1000 rows the copy is sent in batches of 1000. Otherwise BatchSize
                    ' keeps its default of 0, which sends all rows in one batch.
                    If (sourceTable.Rows.Count > 1000) Then
                        sqlCopyObject.BatchSize = 1000
                    End If
                    ' Columns are mapped by name, so each merged table may list its columns in
                    ' any order and may lack some of the target's columns.
                    For Each sourceColumn As DataColumn In sourceTable.Columns
                        sqlCopyObject.ColumnMappings.Add(sourceColumn.ColumnName, sourceColumn.ColumnName)
                    Next
                    sqlCopyObject.WriteToServer(sourceTable)
                End If

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "PopulateAllMonthlyHitsTableEntries()-sqlCopy from: ", ex.Message)
        Finally
            ' Runs on success and on failure, releasing the in-memory table and closing the bulk
            ' copy object.
            If sourceTable IsNot Nothing Then
                sourceTable.Dispose()
                sourceTable = Nothing
            End If

            If sqlCopyObject IsNot Nothing Then
                sqlCopyObject.Close()
                sqlCopyObject = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the rows of SiteMonthlyHitsTable with their grouped totals. Text and date columns
    ''' form the group, and every Int32 column is summed. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub CalculateSiteHitsSummary2()
        Dim summaryQuery As String = ""
        Dim summaryMonthCount As Integer = 0
        Dim schemaTable As DataTable = Nothing
        Dim schemaAdapter As SqlDataAdapter = Nothing
        Dim commandBuilder As SqlCommandBuilder = Nothing
        Dim groupByClause As String = ""
        Dim selectClause As String = ""
        Dim finalQuery As String = ""
        Try
            If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_dbConnection, "SiteMonthlyHitsTable", "CalculateListHitsSummary()") Then
                ' Dropping the page and date columns makes rows that differed only in those values
                ' group together; their values are lost for good.
                Pelvera.PELMEDOR.Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Page URL]", _dbConnection, "")
                Pelvera.PELMEDOR.Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Last Accessed Date]", _dbConnection, "")

                ' WHERE 1=2 returns no rows, so Fill yields only the column names and types.
                schemaAdapter = New SqlDataAdapter("SELECT * FROM SiteMonthlyHitsTable WHERE 1=2", _dbConnection)
                commandBuilder = New SqlCommandBuilder(schemaAdapter)
                schemaAdapter.InsertCommand = commandBuilder.GetInsertCommand
                schemaTable = New DataTable
                schemaAdapter.Fill(schemaTable)
                Try
                    Dim columnName As String = ""
                    For Each Column As DataColumn In schemaTable.Columns
                        columnName = Column.ColumnName
                        ' These two names are skipped in case a drop above did not take effect.
                        If (columnName = "Last Accessed Date" Or columnName = "Page URL") Then

                        Else
                            columnName = "[" & columnName & "]"

                            ' Int32 columns are summed under their own name; all other columns are
                            ' selected and grouped. For columns [Web URL] text, [UserName] text
                            ' and [Total Hits] int, the select clause is [Web
                            ' URL],[UserName],sum([Total Hits]) as [Total Hits] and the group
                            ' clause is [Web URL],[UserName].
                            If Column.DataType.ToString = "System.Int32" Then
                                selectClause = selectClause & "sum(" & columnName & ") as " & columnName & ","
                            Else
                                selectClause = selectClause & columnName & ","
                                groupByClause = groupByClause & columnName & ","
                            End If

                        End If
                        columnName = ""
                    Next

                    If selectClause.EndsWith(",") Then
                        selectClause = selectClause.Remove(selectClause.Length - 1)
                    End If
                    If groupByClause.EndsWith(",") Then
                        groupByClause = groupByClause.Remove(groupByClause.Length - 1)
                    End If
                    groupByClause = " GROUP BY " & groupByClause
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "Creating Site Hits Summary columns", ex.Message)
                Finally
                    If schemaAdapter IsNot Nothing Then
                        schemaAdapter.Dispose()
                        schemaAdapter = Nothing
                    End If
                    If schemaTable IsNot Nothing Then
                        schemaTable.Dispose()
                        schemaTable = Nothing
                    End If
                End Try

                Dim sumMonthDataTable As DataTable = Nothing
                Dim summaryRead As Boolean = False
                ' With the example above, the query reads SELECT [Web URL],[UserName],sum([Total
                ' Hits]) as [Total Hits] FROM SiteMonthlyHitsTable GROUP BY [Web URL],[UserName].
                finalQuery = " SELECT " & selectClause & " FROM SiteMonthlyHitsTable" & groupByClause
                sumMonthDataTable = Pelvera.PELMEDOR.Data.OpenQuery(finalQuery, _dbConnection, "CalculateHitsSummary()", summaryRead)
                ' The old rows are deleted only when summaryRead is True after OpenQuery. The
                ' grouped rows are then written back into the emptied table.
                If summaryRead Then Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from SiteMonthlyHitsTable", _dbConnection, "")
                If Not sumMonthDataTable Is Nothing Then
                    If sumMonthDataTable.Rows.Count > 0 Then
                        ' No column mappings are added, so SqlBulkCopy matches columns by
                        ' position. That works because the select lists the remaining columns in
                        ' the table's own order. A leftover column, for example from a failed
                        ' drop, would shift the positions.
                        Dim sqlCopyObject As New SqlBulkCopy(_dbConnection)
                        If sumMonthDataTable.Rows.Count > 1000 Then
                            sqlCopyObject.BatchSize = 1000
                        End If
                        sqlCopyObject.DestinationTableName = "SiteMonthlyHitsTable"
                        Dim columnDictionary As New Dictionary(Of String, String)
                        Dim columnsCommand As SqlCommand = New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", _dbConnection)
                        Dim reader As SqlDataReader = columnsCommand.ExecuteReader()
                        Using reader
                            While reader.Read()
                                If reader.GetString(0) IsNot Nothing Then
                                    columnDictionary.Add(reader.GetString(0), reader.GetString(1))
                                End If
                            End While
                        End Using
                        ' The summary reuses the table's own column names as aliases, so this
                        ' normally finds nothing to add.
                        For Each summaryColumn As DataColumn In sumMonthDataTable.Columns
                            If Not columnDictionary.ContainsKey(summaryColumn.ColumnName) Then
                                Dim dataType As String = "nvarchar(MAX)"
                                If summaryColumn.DataType Is GetType(Integer) Then
                                    dataType = "Int"
                                ElseIf summaryColumn.DataType Is GetType(DateTime) Then
                                    dataType = "datetime"
                                End If
                                Try
                                    Dim oSQLCommand As SqlCommand = New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & summaryColumn.ColumnName & "]" & dataType, _dbConnection)
                                    oSQLCommand.ExecuteNonQuery()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CalculateSiteHitsSummary()-sqlCopy Adding the Missing column-" & summaryColumn.ColumnName)
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CalculateSiteHitsSummary()-sqlCopy Adding the Missing column failed-" & ex.Message)
                                End Try
                            End If
                        Next
                        sqlCopyObject.WriteToServer(sumMonthDataTable)
                        sqlCopyObject.Close()
                        sqlCopyObject = Nothing
                    End If
                    sumMonthDataTable.Dispose()
                    sumMonthDataTable = Nothing
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GerSiteHitsSummaryCalculation()-Single Site", ex.Message)
        Finally
            ' Covers an exception thrown before the inner Finally ran. The inner block sets both
            ' fields to Nothing, so nothing is disposed twice.
            If schemaAdapter IsNot Nothing Then
                schemaAdapter.Dispose()
                schemaAdapter = Nothing
            End If
            If schemaTable IsNot Nothing Then
                schemaTable.Dispose()
                schemaTable = Nothing
            End If
        End Try
    End Sub

#End Region

End Class
