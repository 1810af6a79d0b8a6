' Gathers the staged page-hit records of one SharePoint web (its own pages, not its subwebs) and
' rolls them up into one row per page URL, holding the web, the page, the latest visit date,
' summed hits and a visit counter per month column. It then makes sure the task's monthly usage
' table exists and has every column the rollup produced, bulk copies the rows in, and deletes the
' staged records it read. CreateWebPageHitsCommand builds the same URL filter for both the select
' and the delete, so the deleted rows are the rows that were read. The table names depend on the
' shared TaskTableName, and each column used is also added to the shared RetainedColumns list.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.PELMEDOR.CommonFunctions
Imports Pelvera.Office.Application.Logging


Partial Public Class SiteReportGenerator
    Implements IPermissionReporter



    Private Sub WriteMonthlyPageHits(ByVal web As SPWeb)

        Try
            Dim sPageHitsCommand As SqlCommand
            Dim PageHitsReader As SqlDataReader
            Dim rowB1 As DataRow

            Dim currentMonthName As String
            Dim currentMonth As String
            Dim currentYear As String
            Dim lastVisit As Date
            Dim CurrentViewCounterColumn As String



            StatusText("Retrieving details for '" & web.Title & "'", 0)


            Dim currenCols As List(Of String)

            Dim worktable As DataTable

            ' currenCols records the work table's column names in the order they are added; the
            ' schema text, the column checks and the bulk-copy mappings are all built from it.
            currenCols = New List(Of String)
            worktable = New DataTable("Worktable")
            worktable.Columns.Add("Web Url", Type.GetType("System.String"))
            worktable.Columns.Add("Web Title", Type.GetType("System.String"))
            Dim pk(1) As DataColumn
            Dim pkc1 As DataColumn

            pkc1 = New DataColumn
            pkc1.DataType = Type.GetType("System.String")
            pkc1.ColumnName = "Page URL"
            worktable.Columns.Add(pkc1)
            ' Page URL is the key that Rows.Find uses below, so each page gets a single row
            ' however many staged records it has.
            pk(0) = pkc1
            currenCols.Add("Web URL")
            currenCols.Add("Web Title")
            currenCols.Add("Page URL")

            worktable.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))
            worktable.Columns.Add("Total Hits", Type.GetType("System.Int32"))

            currenCols.Add("Last Accessed Date")
            currenCols.Add("Total Hits")

            worktable.PrimaryKey = pk

            Dim weburl As String
            Dim webtitle As String

            weburl = web.Url
            webtitle = web.Title

            Using sqlconn2 As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(AppDatabaseName, False, "", "")

                Dim siteSiteUrl As String = web.ServerRelativeUrl

                ' Select * returns the staged columns by position: the reader takes column 0 as
                ' the page URL, column 2 as the visit time and column 3 as the hit count, so the
                ' staged table's column order must stay that way.
                sPageHitsCommand = CreateWebPageHitsCommand("Select *", web, sqlconn2)
                Using sPageHitsCommand

                    PageHitsReader = sPageHitsCommand.ExecuteReader
                    Using PageHitsReader

                        While PageHitsReader.Read

                            rowB1 = worktable.Rows.Find(PageHitsReader.GetString(0))

                            If rowB1 Is Nothing Then

                                ' Going through the short date string drops the time of day, so
                                ' only calendar dates are compared and stored.
                                lastVisit = CDate(PageHitsReader.GetDateTime(2).ToShortDateString)
                                currentMonth = PageHitsReader.GetDateTime(2).ToString("MM")
                                currentYear = PageHitsReader.GetDateTime(2).ToString("yyyy")
                                currentMonthName = SelectMonthName(currentMonth)

                                ' Month columns are created only when a record first falls in that
                                ' month and year; the name is SelectMonthName's result for the
                                ' two-digit month followed by the four-digit year.
                                If worktable.Columns.Contains(currentMonthName & currentYear) = False Then
                                    worktable.Columns.Add(currentMonthName & currentYear, Type.GetType("System.Int32"))
                                    worktable.Columns(currentMonthName & currentYear).DefaultValue = 0
                                    currenCols.Add(currentMonthName & currentYear)
                                End If

                                Dim newRow As DataRow = worktable.Rows.Add(weburl, webtitle, PageHitsReader.GetString(0), lastVisit.ToShortDateString, PageHitsReader.GetInt32(3))
                                ' Month columns count staged records, not hits: for one page with
                                ' three records in a month holding 5, 2 and 4 hits, Total Hits
                                ' becomes 11 and the month column becomes 3.
                                newRow.Item(currentMonthName & currentYear) = 1

                            Else
                                Dim allCurrentViewPageHits As Integer
                                allCurrentViewPageHits = PageHitsReader.GetInt32(3)
                                lastVisit = CDate(PageHitsReader.GetDateTime(2).ToShortDateString)

                                ' Keeps whichever is later, the date already stored or this
                                ' record's date, so the row ends up with the latest visit.
                                If rowB1.Item("Last Accessed Date").date > lastVisit.Date Then
                                    lastVisit = CDate(rowB1.Item("Last Accessed Date"))
                                ElseIf rowB1.Item("Last Accessed Date").date <= lastVisit.Date Then
                                    lastVisit = lastVisit
                                End If
                                currentMonth = PageHitsReader.GetDateTime(2).ToString("MM")
                                currentYear = PageHitsReader.GetDateTime(2).ToString("yyyy")

                                currentMonthName = SelectMonthName(currentMonth)
                                CurrentViewCounterColumn = currentMonthName + currentYear


                                If worktable.Columns.Contains(CurrentViewCounterColumn) Then
                                    rowB1.BeginEdit()
                                    rowB1.Item("Total Hits") = rowB1.Item("Total Hits") + allCurrentViewPageHits
                                    rowB1.Item("Last Accessed Date") = lastVisit.ToShortDateString
                                    ' A row added before this month column existed holds DBNull in
                                    ' it, because the column's default was only set after the
                                    ' column was added.
                                    If rowB1.Item(CurrentViewCounterColumn) Is DBNull.Value Then
                                        rowB1.Item(CurrentViewCounterColumn) = 0
                                    End If
                                    rowB1.Item(CurrentViewCounterColumn) = rowB1.Item(CurrentViewCounterColumn) + 1
                                    rowB1.EndEdit()
                                Else
                                    ' A page whose new record falls in a month no earlier record
                                    ' produced gets the column here, starting at 1.
                                    worktable.Columns.Add(CurrentViewCounterColumn, Type.GetType("System.String"))
                                    worktable.Columns(CurrentViewCounterColumn).DefaultValue = 0
                                    currenCols.Add(CurrentViewCounterColumn)

                                    rowB1.BeginEdit()
                                    rowB1.Item("Last Accessed Date") = lastVisit.ToShortDateString
                                    rowB1.Item("Total Hits") = rowB1.Item("Total Hits") + allCurrentViewPageHits
                                    rowB1.Item(CurrentViewCounterColumn) = 1
                                    rowB1.EndEdit()

                                End If


                            End If
                        End While

                    End Using
                End Using

                Dim sqlR1 As String = String.Empty

                sqlR1 = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[Last Accessed Date] Datetime,"

                ' Starts at index 4 because the first four names (web URL, web title, page URL,
                ' last accessed date) are written out above; Total Hits and every month column
                ' become integer columns defaulting to 0.
                For i As Integer = 4 To currenCols.Count - 1
                    sqlR1 = sqlR1 & "[" & currenCols(i) & "] integer default 0 null   ,"
                Next
                ' Drops the trailing comma and closes the list; the opening parenthesis comes from
                ' the CREATE TABLE text below.
                sqlR1 = sqlR1.Remove(sqlR1.LastIndexOf(","))

                sqlR1 = sqlR1 & ") "


                ' The table is created only if it does not exist yet; when it already exists, the
                ' missing columns are added by the ALTER step below.
                If Not Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(sqlconn2, "PageHitsMonthlyUsage" & TaskTableName, "") Then

                    Using sqlPageHitMonthly As SqlCommand = New SqlCommand("Create table PageHitsMonthlyUsage" & TaskTableName & "( " & sqlR1 & "", sqlconn2)
                        sqlPageHitMonthly.ExecuteNonQuery()

                    End Using
                End If
                For Each colName As String In currenCols
                    If RetainedColumns.Contains(colName) = False Then
                        RetainedColumns.Add(colName)
                    End If
                Next

                Dim curretcols As List(Of String)
                Dim sqlTaskColumns As String
                curretcols = New List(Of String)

                ' Reads the existing column names of the monthly table from sys.columns so they
                ' can be compared with the columns this run produced.
                sqlTaskColumns = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                sqlTaskColumns = sqlTaskColumns & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                sqlTaskColumns = sqlTaskColumns & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                sqlTaskColumns = sqlTaskColumns & "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & TaskTableName & "')"


                Using sTaskColumnsCommand As SqlCommand = New SqlCommand(sqlTaskColumns, sqlconn2)
                    Dim TaskColumnsReader As SqlDataReader = sTaskColumnsCommand.ExecuteReader
                    Using TaskColumnsReader
                        While TaskColumnsReader.Read
                            curretcols.Add(TaskColumnsReader.GetString(0))
                        End While
                    End Using
                End Using

                ' The loop goes over a copy so that adding to currenCols inside it cannot change
                ' the list being enumerated.
                Dim currenCols1 As New List(Of String)(currenCols)


                For Each taskCoumn As String In currenCols1
                    If curretcols.Contains(taskCoumn) = False Then


                        If currenCols.Contains(taskCoumn) = False Then
                            currenCols.Add(taskCoumn)
                        End If

                        Dim AlterCmd As SqlCommand
                        ' Adds each column produced this run that the table lacks, such as a month
                        ' seen for the first time, as an integer column defaulting to 0.
                        AlterCmd = New SqlCommand("Alter table PageHitsMonthlyUsage" & TaskTableName & " add  [" & taskCoumn & "] integer default 0 null ", sqlconn2)
                        AlterCmd.ExecuteNonQuery()
                    End If
                Next


                Dim bcopy As SqlBulkCopy
                bcopy = New SqlBulkCopy(sqlconn2)

                Using bcopy
                    ' A timeout of 0 lets the bulk copy run without a time limit.
                    bcopy.BulkCopyTimeout = 0
                    For Each column As String In currenCols
                        ' Columns are mapped by name, source to destination, so each name in
                        ' currenCols must match a column in the database table.
                        bcopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(column, column))

                    Next
                    ' Sends the whole table as one batch; a row count of zero also means a single
                    ' batch.
                    bcopy.BatchSize = worktable.Rows.Count
                    bcopy.DestinationTableName = "PageHitsMonthlyUsage" + TaskTableName & ""
                    bcopy.WriteToServer(worktable)
                    bcopy.Close()
                End Using


                ' Releases the copied rows; the staged records are deleted from the database next.
                worktable.Rows.Clear()


                ' Runs only after the bulk copy succeeds. If anything earlier throws, the records
                ' stay staged for the next run. Only this web's own pages are matched, not those of its subwebs.
                sPageHitsCommand = CreateWebPageHitsCommand("Delete", web, sqlconn2)
                Using sPageHitsCommand
                    sPageHitsCommand.ExecuteNonQuery()

                End Using

            End Using


        Catch ex As Exception
            ' The exception is logged with the web URL and not rethrown, so the caller goes on
            ' with its work and no staged records are deleted for this web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlyPageHitsInfoIntoDBUsingIISLog()", ex.Message + vbTab + web.Url)
        End Try
    End Sub

    ' Builds a command over the staged records of this web's own pages, leaving out its subwebs.
    Private Function CreateWebPageHitsCommand(ByVal verb As String, ByVal web As SPWeb, ByVal conn As SqlConnection) As SqlCommand
        Dim cmd As New SqlCommand()
        ' Trimming the trailing slash lets the root web, whose path is a single slash, yield the
        ' pattern "/%" and an empty exact match.
        Dim webPath As String = web.ServerRelativeUrl.TrimEnd("/"c)
        Dim filter As String = "(url like @siteUrl or url = @siteExact)"
        ' For a web at /sites/a with a subweb /sites/a/b, the filter keeps /sites/a and /sites/a/x
        ' but drops /sites/a/b and /sites/a/b/y.
        cmd.Parameters.AddWithValue("@siteUrl", webPath & "/%")
        cmd.Parameters.AddWithValue("@siteExact", webPath)
        ' The counter gives each subweb its own pair of parameter names, so any number of subwebs
        ' can be excluded in one command.
        Dim i As Integer = 0
        For Each subWeb As SPWeb In web.Webs
            ' Each SPWeb taken from Webs is disposed once its path has been read.
            Using subWeb
                Dim subPath As String = subWeb.ServerRelativeUrl.TrimEnd("/"c)
                filter = filter & " and not (url like @sub" & i & " or url = @subExact" & i & ")"
                cmd.Parameters.AddWithValue("@sub" & i, subPath & "/%")
                cmd.Parameters.AddWithValue("@subExact" & i, subPath)
            End Using
            i += 1
        Next
        ' The verb goes right before "from", so passing "Select *" reads the records and passing
        ' "Delete" removes the same set.
        cmd.CommandText = verb & " from UsagePageHitsTable" & TaskTableName & " where " & filter
        cmd.Connection = conn
        Return cmd
    End Function


End Class
