' Builds per-list monthly usage figures in SQL Server from stored hit records for SharePoint
' lists. For each list whose template is selected, WriteListHitsToDb folds the list's hit records
' into one in-memory row and widens ListHitsMonthlyUsage<task> to fit it. That row holds a Total
' Hits sum and one count column per month. The method then bulk-copies the row and deletes the
' consumed hits. The other members merge per-period tables into SiteMonthlyHitsTable, give that
' table a List Name column derived from Page URL, and purge its rows for lists outside the
' template filter. The shared ColumnNames list collects every column name seen across calls.
Imports STSLogParser
Imports Microsoft.SharePoint
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.Text
Imports Pelvera.PELMEDOR

Partial Public Class AuditReportGenerator
	Implements IPermissionReporter

#Region "UsageHitsTable based list hits calculation using IISLog files using from report "

	''' <summary>
	''' Total Hits sums the hits value of every record for the list, while each month column counts
	''' how many records fall in that month. A null list returns at once. Any exception is logged
	''' against the list's root folder URL and ends the work for that list.
	''' </summary>
	Private Sub WriteListHitsToDb(ByVal web As SPWeb, ByVal list As SPList)					  ' method to calculate and store the list usage hits using IISLog file from the report
		Try
			Dim listNameColumn As DataColumn
			Dim progressShown As Boolean = False
			If (list Is Nothing) Then
				Exit Sub
			End If
			Dim keyColumns() As DataColumn
			Dim listTitle As String
			Dim listUrl As String
			If progressShown = False Then

				ReportProgress("Retrieving details for '" & web.Title & "'", 0)
				progressShown = True

			End If
			Dim columnNameList As New List(Of String)

			Dim workTable As New System.Data.DataTable("Worktable")
			workTable.Columns.Add("Web Url", Type.GetType("System.String"))					   ' Add Web Url column to datatable
			workTable.Columns.Add("Web Title", Type.GetType("System.String"))				  ' Add Web Title  column to datatable
			workTable.Columns.Add("List URL", Type.GetType("System.String"))				  ' Add List Url  column to datatable
			ReDim keyColumns(1)
			listNameColumn = New DataColumn
			listNameColumn.DataType = Type.GetType("System.String")
			listNameColumn.ColumnName = "List Name"
			workTable.Columns.Add(listNameColumn)

			' List Name is the primary key, so Rows.Find by list title returns the single row this
			' method builds, or Nothing before it exists.
			keyColumns(0) = listNameColumn
			' columnNameList mirrors the destination columns in order. The first four become text
			' columns, and everything from index 4 on becomes an integer column in SQL: Total
			' Hits, then each month column as it is met.
			columnNameList.Add("Web URL")														  '  add the column name to list 
			columnNameList.Add("Web Title")														  '  add the column name to list 
			columnNameList.Add("List URL")														  '  add the column name to list 
			workTable.Columns.Add("Total Hits", Type.GetType("System.Int32"))				  ' Add Total Hits column to datatable
			columnNameList.Add("List Name")														  '  add the column name to list 
			columnNameList.Add("Total Hits")													  '  add the column name to list 
			workTable.PrimaryKey = keyColumns
			Dim webUrl As String = web.Url
			Dim webTitle As String = web.Title
			listUrl = list.RootFolder.Url
			listTitle = list.Title
			Using connection As SqlConnection = Data.OpenConnection(Common.AppDatabaseName, False, "", "")
				Dim listServerUrl As String
				Dim row As DataRow
				Dim monthNumber As String
				Dim yearText As String
				Dim monthName As String
				Dim serverRelativeUrl As String = list.RootFolder.ServerRelativeUrl
				Using command As New SqlCommand("Select * from UsageListHitsTable" & Common.TaskTableName & " where (url = @listUrl or url like @url)", connection)
					' Records for the list's root folder and any URL beneath it are read.
					command.Parameters.AddWithValue("@listUrl", serverRelativeUrl)
					' The "/%" suffix makes the LIKE match pages inside the list folder, so
					' /sites/a/Tasks matches /sites/a/Tasks/AllItems.aspx but not /sites/a/Tasks2.
					command.Parameters.AddWithValue("@url", serverRelativeUrl & "/%")
					Using reader As SqlDataReader = command.ExecuteReader
						listServerUrl = list.RootFolder.ServerRelativeUrl
						If reader.HasRows Then
							While reader.Read()
								Dim hits As Integer
								Dim hitYear As String
								Dim hitMonthName As String
								Dim hitMonth As String
								' Only the first record finds no row; it creates the row, and
								' every later record updates it.
								row = workTable.Rows.Find(New Object() {listTitle})
								If row Is Nothing Then
									Dim hitDate As DateTime
									' Column 2 of a record holds the hit date and column 3 its hit
									' count. The month column name is whatever SelectMonthName
									' returns for the two-digit month, followed by the year, so
									' 2024-03-15 yields that name for "03" plus "2024".
									hitDate = reader.GetDateTime(2)
									monthNumber = hitDate.ToString("MM")
									hitDate = reader.GetDateTime(2)
									yearText = hitDate.ToString("yyyy")
									monthName = CommonFunctions.SelectMonthName(monthNumber)
									If Not workTable.Columns.Contains(monthName & yearText) Then
										workTable.Columns.Add(monthName & yearText, Type.GetType("System.Int32"))
										workTable.Columns.Item(monthName & yearText).DefaultValue = 0
										columnNameList.Add(monthName & yearText)
									End If
									' Values fill columns by position: the fifth, the record's
									' hits, goes to Total Hits. The sixth, 1, lands in the month
									' column just added, which is the sixth column because this
									' branch runs only for the first record.
									workTable.Rows.Add(New Object() {webUrl, webTitle, listServerUrl, listTitle, reader.GetInt32(3), 1})
								Else
									hits = reader.GetInt32(3)
									Dim readDate As DateTime
									readDate = reader.GetDateTime(2)
									hitMonth = readDate.ToString("MM")
									readDate = reader.GetDateTime(2)
									hitYear = readDate.ToString("yyyy")
									hitMonthName = CommonFunctions.SelectMonthName(hitMonth)
									If (workTable.Columns.Contains(hitMonthName & hitYear)) Then
										row.BeginEdit()
										row.Item("Total Hits") = row.Item("Total Hits") + hits
										' Columns.Add runs before DefaultValue is set, so a month
										' column added after the row exists leaves that row
										' holding DBNull; it is set to 0 before counting.
										If (row.Item(hitMonthName & hitYear) Is DBNull.Value) Then
											row.Item(hitMonthName & hitYear) = 0
										End If
										row.Item(hitMonthName & hitYear) += 1
										row.EndEdit()
									Else
										' A month first seen after the row exists gets a new
										' column, and this record starts its count at 1.
										workTable.Columns.Add(hitMonthName & hitYear, Type.GetType("System.String"))
										workTable.Columns.Item(hitMonthName & hitYear).DefaultValue = 0
										columnNameList.Add(hitMonthName & hitYear)
										row.BeginEdit()
										row.Item("Total Hits") = row.Item("Total Hits") + hits
										row.Item(hitMonthName & hitYear) = 1
										row.EndEdit()
									End If
								End If
							End While
						Else
							' With no records the list still gets a row, with Total Hits 0 and no
							' month columns, so every processed list appears in the output.
							workTable.Rows.Add(New Object() {webUrl, webTitle, listServerUrl, listTitle, 0})
						End If
					End Using
				End Using

				Dim columnDefinitions As String = String.Empty
				columnDefinitions = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[List URL] nvarchar(max),[List Name] nvarchar(max),"
				For columnIndex As Integer = 4 To columnNameList.Count - 1
					columnDefinitions = columnDefinitions & "[" & columnNameList(columnIndex) & "] integer default 0 null   ,"
				Next
				columnDefinitions = columnDefinitions.Remove(columnDefinitions.LastIndexOf(","))
				columnDefinitions = columnDefinitions & ") "
				' The table is created only when missing; an existing table is widened by the
				' ALTER loop below instead.
				If Data.DoesTableExistsInDatabase(connection, "ListHitsMonthlyUsage" & Common.TaskTableName, "") = False Then
					Using createCommand As New SqlCommand("Create table ListHitsMonthlyUsage" & Common.TaskTableName & "( " & columnDefinitions & "", connection)
						createCommand.ExecuteNonQuery()
					End Using
				End If
				Dim existingColumns As List(Of String)
				Dim columnQuery As String
				existingColumns = New List(Of String)
				' Reads the destination table's current column names from the catalog views, so
				' the later ALTERs add only columns it lacks.
				columnQuery = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
				columnQuery = columnQuery & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
				columnQuery = columnQuery & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
				columnQuery = columnQuery & "WHERE c.object_id = OBJECT_ID('ListHitsMonthlyUsage" & Common.TaskTableName & "')"
				Using columnCommand As New SqlCommand(columnQuery, connection)
					Using columnReader As SqlDataReader = columnCommand.ExecuteReader()
						While columnReader.Read()
							existingColumns.Add(columnReader.GetString(0))
						End While
					End Using
				End Using
				' ColumnNames is state shared across calls; it gathers, without duplicates, every
				' column name met for any list.
				For Each columnName As String In columnNameList
					If Not ColumnNames.Contains(columnName) Then
						ColumnNames.Add(columnName)

					End If
				Next
				Dim columnSnapshot As List(Of String) = New List(Of String)(columnNameList)
				For Each newColumn As String In columnSnapshot
					' A name used in this run but absent from the table is added as a nullable
					' integer with default 0, so months first seen for this list widen the shared
					' table before the copy.
					If Not existingColumns.Contains(newColumn) Then
						If Not (columnNameList.Contains(newColumn)) Then
							columnNameList.Add(newColumn)
						End If

						Using alterCommand As New SqlCommand("Alter table ListHitsMonthlyUsage" & Common.TaskTableName & " add  [" & newColumn & "] integer default 0 null ", connection)
							alterCommand.ExecuteNonQuery()
						End Using

					End If
				Next
				' Columns are mapped by name, so position in the DataTable does not matter. A
				' timeout of 0 removes the time limit, and the batch size equals the table's row
				' count, which here is one row.
				Using bulkCopy As New SqlBulkCopy(connection)
					bulkCopy.BulkCopyTimeout = 0
					For Each mappedColumn As String In columnNameList
						bulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(mappedColumn, mappedColumn))
					Next
					bulkCopy.BatchSize = workTable.Rows.Count
					bulkCopy.DestinationTableName = "ListHitsMonthlyUsage" & Common.TaskTableName & ""
					bulkCopy.WriteToServer(workTable)
					bulkCopy.Close()
				End Using
				workTable.Rows.Clear()
				' Once the summary is stored, the source hits under this list's path are deleted.
				' The pattern is a plain prefix with no "/". The Exit Sub inside the Using blocks
				' still disposes the command and the connection.
				Using deleteCommand As New SqlCommand("Delete from UsageHitsTable" & Common.TaskTableName & " where url like @url", connection)
					deleteCommand.Parameters.AddWithValue("@url", serverRelativeUrl & "%")
					deleteCommand.ExecuteNonQuery()
					Exit Sub
				End Using
			End Using

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsMonthlyInfoIntoDBUsingIISLog()", list.RootFolder.ServerRelativeUrl, ex.Message)


		End Try
	End Sub

	''' <summary>
	''' Each web template whose name appears in the pipe-separated _listTemplateFilter selects a
	''' template type. Every list on the web with that base template is summarised through
	''' WriteListHitsToDb. ShouldCancelCollection is checked before each template and each list, so
	''' a cancel takes effect between lists.
	''' </summary>
	Private Sub ProcessListTemplates(ByVal web As SPWeb)												' method to get all the lists based on listtype of given path and calculate the list hits 
		Dim list As SPList
		Dim lists As SPListCollection
		Dim template As SPListTemplate
		Dim templates As SPListTemplateCollection
		Dim templateType As String = ""
		lists = web.Lists
		templates = web.ListTemplates
		Dim templateNames() As String
		Dim index As Integer
		' A filter without a pipe is placed in the first slot of a two-slot array.
		If _listTemplateFilter.Contains("|") Then
			templateNames = _listTemplateFilter.Split("|"c)
		Else
			ReDim templateNames(1)
			templateNames(0) = _listTemplateFilter
		End If

		For Each template In templates
			If (ShouldCancelCollection()) Then
				Exit Sub
			End If
			For index = 0 To templateNames.Length - 1
				If template.Name = templateNames(index) Then
					templateType = template.Type
					For Each list In lists
						If (ShouldCancelCollection()) Then
							Exit Sub
						End If
						If list.BaseTemplate = templateType Then
							WriteListHitsToDb(web, list)
						End If

					Next
					templateType = ""
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Removes SiteMonthlyHitsTable rows for lists on this web whose template is outside the
	''' filter, then repeats for subwebs. The check sits inside the loop over matching templates, so
	''' a web that offers none of the selected templates purges nothing. A list can be checked once
	''' per matched template, and a repeat delete removes nothing new.
	''' </summary>
	Private Sub PurgeMismatchedListHits(ByVal web As SPWeb, ByVal lists As SPListCollection)
		Dim templates As SPListTemplateCollection
		Dim templateType As String = ""
		Dim templateNames() As String
		Dim template As SPListTemplate
		Dim index As Integer
		Dim list As SPList
		Dim subWeb As SPWeb
		Try

			templates = web.ListTemplates
			If _listTemplateFilter.Contains("|") Then
				templateNames = _listTemplateFilter.Split("|"c)
			Else
				ReDim templateNames(1)
				templateNames(0) = _listTemplateFilter
			End If
			For Each template In templates
				If (ShouldCancelCollection()) Then
					Exit Sub
				End If
				Try
					For index = 0 To templateNames.Length - 1
						If template.Name = templateNames(index) Then
							templateType = template.Type
							For Each list In lists
								If (ShouldCancelCollection()) Then
									Exit Sub
								End If
								' A failure on one list is swallowed so the remaining lists are
								' still checked; template-level failures are logged below.
								Try
									' Rows are deleted for every list on this web whose base
									' template matches none of the selected templates, matched by
									' list title and web URL.
									If Not templates.Cast(Of SPListTemplate)().Any(Function(t) t.Type = list.BaseTemplate AndAlso Array.IndexOf(templateNames, t.Name) >= 0) Then
										'we need to delete the remaining entries from the table
										Using purgeCommand As New SqlCommand("Delete from SiteMonthlyHitsTable where [List Name]=@listName and [Web URL]=@webUrl", _connection)
											purgeCommand.Parameters.AddWithValue("@listName", list.Title)
											purgeCommand.Parameters.AddWithValue("@webUrl", web.Url)
											purgeCommand.ExecuteNonQuery()
										End Using
									End If
								Catch ex As Exception
								End Try
							Next
							templateType = ""

						End If
					Next
				Catch templateEx As Exception
					ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListMonthlyHitsForSelectedListType()-1", templateEx.Message)
				End Try

			Next
			templates = Nothing
			' When _reportScope is 1 the purge recurses through every subweb at every depth. Each
			' subweb is disposed after its own subtree is processed. A failing subweb is skipped
			' silently.
			If Me._reportScope = 1 Then
				For Each subWeb In web.Webs
					Try
						PurgeMismatchedListHits(subWeb, subWeb.Lists)
						subWeb.Dispose()
					Catch subWebEx As Exception
					End Try
				Next
			End If

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListMonthlyHitsForSelectedListType()", ex.Message)

		End Try

	End Sub

	''' <summary>
	''' The SQL update keeps the text of Page URL before its first '/'. "lists/Tasks/AllItems.aspx"
	''' gives "lists", and a URL with no '/' gives an empty string because CHARINDEX returns 0. Rows
	''' left as "lists" are then refined one by one in code.
	''' </summary>
	Private Sub AddListNameColumn()
		Dim updateQuery As String = ""
		Dim alterQuery As String = ""
		Dim table As DataTable
		Dim row As System.Data.DataRow
		Dim pageUrl, listName, derivedName As String
		Try
			'there is no listname column in the table
			alterQuery = "ALTER TABLE SiteMonthlyHitsTable ADD [List Name] nVarchar(300)"
			updateQuery = "UPDATE SiteMonthlyHitsTable SET [List Name] =substring([Page URL],0,(SELECT charindex('/',[Page URL])))"
			If Data.DoesTableExistsInDatabase(_connection, "SiteMonthlyHitsTable", "ConstructQueryToCreateListNameField()") Then
				Data.ExecuteQuery(alterQuery, _connection, "WriteListHitsMonthlyInfoIntoDB()")
				Data.ExecuteQuery(updateQuery, _connection, "WriteListHitsMonthlyInfoIntoDB()")
				table = Nothing
				table = Data.OpenQuery("SELECT * from SiteMonthlyHitsTable where [List Name]='lists'", _connection, "ConstructQueryToCreateListNameField()", False)
				If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
					For Each row In table.Rows
						Try
							pageUrl = CType(row.Item("Page URL"), String)
							listName = CType(row.Item("List Name"), String)
							derivedName = ""
							If Not String.IsNullOrEmpty(pageUrl) Then
								' Skipping the six characters of "lists/" keeps the next segment,
								' so "lists/Tasks/AllItems.aspx" becomes "Tasks". With no further
								' '/', IndexOf returns -1 and Substring throws, so that row is
								' skipped silently.
								derivedName = pageUrl.Substring(6)
								derivedName = derivedName.Substring(0, derivedName.IndexOf("/"))
								' The update matches on Page URL, so every row with that URL
								' changes at once; a later row with the same URL rewrites the same
								' value.
								Using updateCommand As New SqlCommand("Update SiteMonthlyHitsTable set [List Name]=@listName where [Page URL]=@pageUrl", _connection)
									updateCommand.Parameters.AddWithValue("@listName", derivedName)
									updateCommand.Parameters.AddWithValue("@pageUrl", pageUrl)
									updateCommand.ExecuteNonQuery()
								End Using
							End If
						Catch rowEx As Exception
						End Try
					Next
				End If
			End If

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsMonthlyInfoIntoDB()-creating ListName column ", ex.Message & vbTab & _currentWeb.Url)
		End Try
	End Sub

	''' <summary>
	''' Merges every table named in SourceTables into SiteMonthlyHitsTable. The first table that
	''' exists is copied with SELECT INTO, which creates SiteMonthlyHitsTable with that table's
	''' columns. Every later entry is appended through CopyTableIntoSiteHits. Empty or missing names
	''' before that first copy are passed over, since tableIndex changes only after the creation.
	''' </summary>
	Private Sub PopulateAllMonthlyHitsTable()
		Dim tableIndex As Integer
		tableIndex = 0
		Try
			Dim tableName, key As String
			If Not (SourceTables Is Nothing) AndAlso Not SourceTables.Keys.Count = 0 Then
				For Each key In SourceTables.Keys
					tableName = ""
					tableName = CType(SourceTables.Item(key), String)
					If tableIndex = 0 Then
						If (Not String.IsNullOrEmpty(tableName)) Then
							If Data.DoesTableExistsInDatabase(_connection, tableName, "PopulateAllMonthlyHitsTableEntries()") Then
								Data.ExecuteQuery("Select * into SiteMonthlyHitsTable from " & tableName, _connection, "PopulateAllMonthlyHitsTableEntries()")
								' Later tables are copied into SiteMonthlyHitsTable once it has been created.
								tableIndex = 1
							End If
						End If


					Else
						If Data.DoesTableExistsInDatabase(_connection, "SiteMonthlyHitsTable", "PopulateAllMonthlyHitsTableEntries()") Then
							CopyTableIntoSiteHits(tableName)
						End If

					End If
				Next
			End If
		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "PopulateAllMonthlyHitsTableEntries()", ex.Message)

		Finally
		End Try
	End Sub

	''' <summary>
	''' Appends one table to SiteMonthlyHitsTable. It reads the whole source into memory, adds any
	''' source column the destination lacks, and then bulk-copies the rows.
	''' </summary>
	Private Sub CopyTableIntoSiteHits(ByVal tableName As String)							  ' Method using SqlBulkcopy to insert  records into SiteMonthlyHitsTable in a  particular date
		Dim sourceTable As New DataTable
		Dim bulkCopy As System.Data.SqlClient.SqlBulkCopy = Nothing
		Try
			bulkCopy = New System.Data.SqlClient.SqlBulkCopy(_connection)
			sourceTable = Data.OpenQuery("Select * from " & tableName & "", _connection, "", False)
			bulkCopy.DestinationTableName = "SiteMonthlyHitsTable"
			' Destination column names come from INFORMATION_SCHEMA, keyed by name, so each source
			' column can be checked against them.
			Dim existingColumns As New Dictionary(Of String, String)
			Dim columnsCommand As New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", _connection)
			Dim reader As SqlDataReader = columnsCommand.ExecuteReader
			Try
				While reader.Read
					If Not reader.GetString(0) Is Nothing Then
						existingColumns.Add(reader.GetString(0), reader.GetString(1))
					End If
				End While
			Finally
				If reader IsNot Nothing Then
					reader.Dispose()
				End If
			End Try
			Dim column As DataColumn
			For Each column In sourceTable.Columns
				If existingColumns.ContainsKey(column.ColumnName) = False Then
					'missing column Add it
					Dim sqlType As String = "nvarchar(MAX)"
					' Integer columns map to Int, DateTime to datetime, and anything else to
					' nvarchar(MAX). A failed ALTER is logged and the copy still goes ahead.
					If column.DataType Is GetType(Integer) Then
						sqlType = "Int"
					ElseIf column.DataType Is GetType(DateTime) Then
						sqlType = "datetime"
					End If
					Try
						Dim alterCommand As SqlCommand = New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & column.ColumnName & "]" & sqlType, _connection)
						alterCommand.ExecuteNonQuery()
						ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column-" & column.ColumnName)
					Catch ex As Exception
						ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column failed-" & ex.Message)
					End Try
				End If
			Next
			' No column mappings are set, so SqlBulkCopy pairs source and destination columns by
			' ordinal, and the source order has to line up with SiteMonthlyHitsTable. Over 1000
			' rows go in batches of 1000, so 2500 rows go as 1000, 1000 and 500; smaller tables go
			' in one batch.
			If Not sourceTable Is Nothing AndAlso sourceTable.Rows.Count > 0 Then
				If (sourceTable.Rows.Count > 1000) Then
					bulkCopy.BatchSize = 1000
				End If
				bulkCopy.WriteToServer(sourceTable)

			End If

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "PopulateAllMonthlyHitsTableEntries()-sqlCopy from: ", ex.Message)

		Finally
			' The Finally block releases the in-memory table and closes the bulk copy even when
			' the read or the copy fails.
			If (Not sourceTable Is Nothing) Then
				sourceTable.Dispose()
				sourceTable = Nothing
			End If

			If (Not bulkCopy Is Nothing) Then
				bulkCopy.Close()
				bulkCopy = Nothing
			End If
		End Try
	End Sub

	''' <summary>
	''' AddListNameColumn runs first, so SiteMonthlyHitsTable already carries its List Name values
	''' when CalculateSiteHitsSummary runs.
	''' </summary>
	Private Sub RunMonthlyHitsImport()
		AddListNameColumn()
		CalculateSiteHitsSummary()
	End Sub

#End Region


End Class
