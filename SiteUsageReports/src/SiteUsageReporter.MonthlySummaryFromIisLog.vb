' Summarizes the raw page-hit rows recorded for one SharePoint web into a per-page monthly usage
' table in the application database, then deletes the raw rows it summarized. The single method
' builds an in-memory DataTable keyed on page URL. It folds each raw row into that page's running
' hit total, its latest access date and a count for the row's month and year. The destination
' table is created when absent and widened with a column for any month it lacks, so the bulk copy
' that follows can map every in-memory column by name.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Errors are written to the log and not rethrown, so a caller learns of a failure only through
    ''' the log.
    ''' </summary>
    Private Sub WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog(ByVal s As SPWeb)
        Try
            Dim isProgressShown As Boolean = False
            If isProgressShown = False Then
                UpdateProgressStatus2("Retrieving details for '" & s.Title & "'", 0)
                isProgressShown = True
            End If
            ' listall records column names in the order they are added. It drives both the CREATE
            ' TABLE text, which skips the first four entries, and the bulk-copy mappings, so every
            ' column added to sitetable must also be appended here.
            Dim listall As New List(Of String)
            Dim sitetable As New DataTable("Worktable")
            sitetable.Columns.Add("Web Url", Type.GetType("System.String"))
            sitetable.Columns.Add("Web Title", Type.GetType("System.String"))
            Dim sitetablekey(1) As DataColumn
            Dim url As New DataColumn
            url.DataType = Type.GetType("System.String")
            url.ColumnName = "Page URL"
            sitetable.Columns.Add(url)
            sitetablekey(0) = url
            listall.Add("Web URL")
            listall.Add("Web Title")
            listall.Add("Page URL")
            sitetable.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))
            sitetable.Columns.Add("Total Hits", Type.GetType("System.Int32"))


            listall.Add("Last Accessed Date")
            listall.Add("Total Hits")
            ' Page URL is the primary key, which lets Rows.Find merge all raw rows for the same
            ' page into one summary row.
            sitetable.PrimaryKey = sitetablekey
            ' WebTitle holds the web's URL and SiteTitle its title; they fill the first two
            ' columns of every row.
            Dim WebTitle As String = s.Url
            Dim SiteTitle As String = s.Title
            Using sqlConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")


                Dim webRelativeUrl As String = s.ServerRelativeUrl
                ' The match on the server-relative URL also picks up pages of the web's
                ' sub-sites. Reader columns are read by position: 0
                ' is the page URL, 2 the access time and 3 the hit count.
                Using sqlcmnd1 As New SqlCommand("Select * from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url = @web or url like @url escape '\'  ", sqlConnection)
                    sqlcmnd1.Parameters.AddWithValue("@web", webRelativeUrl)
                    sqlcmnd1.Parameters.AddWithValue("@url", UrlsBelow(webRelativeUrl))
                    Using reader As SqlDataReader = sqlcmnd1.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                ' Find looks up the Page URL key; a miss means this is the first
                                ' raw row seen for that page.
                                Dim existing As DataRow = sitetable.Rows.Find(New Object() {reader.GetString(0)})
                                If existing Is Nothing Then
                                    ' Converting through ToShortDateString drops the time of day,
                                    ' so only the calendar date is stored and compared.
                                    Dim acessdate As Date = reader.GetDateTime(2).ToShortDateString
                                    Dim actualmon As String = reader.GetDateTime(2).ToString("MM")
                                    Dim actualyear As String = reader.GetDateTime(2).ToString("yyyy")
                                    Dim monthname As String = Pelvera.PELMEDOR.CommonFunctions.SelectMonthName(actualmon)
                                    ' Month columns are created on demand and named from
                                    ' SelectMonthName's result followed by the four-digit year.
                                    ' They are listed in listall so they reach the destination
                                    ' table.
                                    If sitetable.Columns.Contains(monthname & actualyear) = False Then
                                        sitetable.Columns.Add(monthname & actualyear, Type.GetType("System.Int32"))
                                        sitetable.Columns(monthname & actualyear).DefaultValue = 0
                                        listall.Add(monthname & actualyear)
                                    End If
                                    Dim newrow As DataRow = sitetable.Rows.Add(New Object() {WebTitle, SiteTitle, reader.GetString(0), acessdate.ToShortDateString, reader.GetInt32(3)})
                                    ' The month column counts raw rows, not hits. A new page
                                    ' starts at 1 for the month of its first row, while column 3's
                                    ' hit count goes into Total Hits.
                                    newrow(monthname & actualyear) = 1
                                Else
                                    Dim urrl As String = reader.GetString(0)
                                    Dim hits As Integer = reader.GetInt32(3)
                                    Dim lastAccessDate As Date = reader.GetDateTime(2).ToShortDateString
                                    ' Keeps the later of the stored and incoming dates, so Last
                                    ' Accessed Date ends as the newest date seen whatever the row
                                    ' order.
                                    If existing("Last Accessed Date").date > lastAccessDate.Date Then
                                        lastAccessDate = existing("Last Accessed Date")
                                    ElseIf existing("Last Accessed Date").date <= lastAccessDate.Date Then
                                        lastAccessDate = lastAccessDate
                                    End If
                                    Dim actualmon As String = reader.GetDateTime(2).ToString("MM")
                                    Dim actualyear As String = reader.GetDateTime(2).ToString("yyyy")
                                    Dim monthname As String = Pelvera.PELMEDOR.CommonFunctions.SelectMonthName(actualmon)
                                    ' For example, two raw rows for the same page in the same
                                    ' month with 5 and 3 hits end as Total Hits 8 and a month
                                    ' count of 2.
                                    If sitetable.Columns.Contains(monthname & actualyear) Then
                                        existing.BeginEdit()
                                        existing("Total Hits") = existing("Total Hits") + hits
                                        existing("Last Accessed Date") = lastAccessDate.ToShortDateString()
                                        ' Rows that existed before this month's column was added
                                        ' may hold DBNull in it, so the cell is zeroed before the
                                        ' increment.
                                        If existing(monthname & actualyear) Is DBNull.Value Then
                                            existing(monthname & actualyear) = 0
                                        End If
                                        existing(monthname & actualyear) = existing(monthname & actualyear) + 1
                                        existing.EndEdit()
                                    Else
                                        ' This is the first raw row for this month in the whole
                                        ' table, so the column is added here and this page's count
                                        ' for it starts at 1.
                                        sitetable.Columns.Add(monthname & actualyear, Type.GetType("System.String"))
                                        sitetable.Columns(monthname & actualyear).DefaultValue = 0
                                        listall.Add(monthname & actualyear)
                                        existing.BeginEdit()
                                        existing("Last Accessed Date") = lastAccessDate.ToShortDateString()
                                        existing("Total Hits") = existing("Total Hits") + hits
                                        existing(monthname & actualyear) = 1
                                        existing.EndEdit()
                                    End If
                                End If
                            End While
                        Else
                            ' With no raw rows, a single placeholder row for the web itself is
                            ' written with no access date and zero hits, so the web still appears
                            ' in the summary.
                            sitetable.Rows.Add(New Object() {WebTitle, SiteTitle, webRelativeUrl, System.DBNull.Value, 0})
                        End If
                    End Using
                End Using
                Dim tablecreatecmd As String = String.Empty
                tablecreatecmd = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[Last Accessed Date] Datetime,"
                ' Index 4 onward covers Total Hits and every month column, all declared as integer
                ' defaulting to 0. The first four columns are given fixed types in the line above.
                For i As Integer = 4 To listall.Count - 1
                    tablecreatecmd = tablecreatecmd + "[" + listall(i) + "] integer default 0 null   ,"
                Next
                ' Drops the trailing comma left by the loop. The fixed column list also ends in a
                ' comma, so this works even when no month columns follow.
                tablecreatecmd = tablecreatecmd.Remove(tablecreatecmd.LastIndexOf(","))
                tablecreatecmd = tablecreatecmd + ") "
                ' CREATE runs only for a missing table; an existing table is brought up to date by
                ' the column check below.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(sqlConnection, "PageHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName, "") = False Then
                    Using sqlCmd As New SqlCommand("Create table PageHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "( " & tablecreatecmd + "", sqlConnection)
                        sqlCmd.ExecuteNonQuery()
                    End Using
                End If
                Dim existingcolumnslst As List(Of String) = New List(Of String)
                ' Reads the destination table's current column names from the SQL Server catalog
                ' views.
                Dim columnQuery As String = "SELECT  c.name 'Column Name' " + "FROM sys.columns c " + _
                "INNER JOIN sys.types t ON c.user_type_id = t.user_type_id " + _
                "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id " + _
                "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id " + _
                "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "')"
                Using sqlcmnd As New SqlCommand(columnQuery, sqlConnection)
                    Using sqlreader As SqlDataReader = sqlcmnd.ExecuteReader
                        While sqlreader.Read
                            existingcolumnslst.Add(sqlreader.GetString(0))
                        End While
                    End Using
                End Using

                ' Iterates a copy because listall may be appended to inside the loop, and changing
                ' a List during For Each raises an exception.
                Dim ListCopy = New List(Of String)(listall)
                For Each item As String In ListCopy
                    If existingcolumnslst.Contains(item) = False Then
                        If listall.Contains(item) = False Then
                            listall.Add(item)
                        End If
                        ' Each column missing from the destination is added as a nullable integer
                        ' with default 0, so later inserts that omit it get 0.
                        Using sqlcmd As New SqlCommand("Alter table PageHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & " add  [" & item & "] integer default 0 null " & "", sqlConnection)
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
                Using SqlBulkCopyobj As New SqlBulkCopy(sqlConnection)
                    ' A timeout of 0 gives the copy no time limit, and a BatchSize equal to the
                    ' row count sends all rows as one batch.
                    SqlBulkCopyobj.BulkCopyTimeout = 0
                    For Each Column As String In listall
                        ' Each mapping uses the same name for source and destination, so each
                        ' listall entry must exist both in sitetable and in the destination table.
                        SqlBulkCopyobj.ColumnMappings.Add(New SqlBulkCopyColumnMapping(Column, Column))
                    Next
                    SqlBulkCopyobj.BatchSize = sitetable.Rows.Count
                    SqlBulkCopyobj.DestinationTableName = "PageHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & ""
                    SqlBulkCopyobj.WriteToServer(sitetable)
                    SqlBulkCopyobj.Close()
                End Using
                sitetable.Rows.Clear()

                ' The raw rows are deleted with the same filter used to read them, and only after
                ' the bulk copy has finished. If anything earlier throws, control jumps to Catch
                ' and the raw rows stay in place for a later run.
                Using Slctcmd As New SqlCommand("Delete from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url = @web or url like @url escape '\'  ", sqlConnection)
                    Slctcmd.Parameters.AddWithValue("@web", webRelativeUrl)
                    Slctcmd.Parameters.AddWithValue("@url", UrlsBelow(webRelativeUrl))
                    Slctcmd.ExecuteNonQuery()
                End Using

            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog()", ex.Message)
        Finally
            ' Disposing here means the method takes over the SPWeb passed in on every path, so
            ' callers must not use it afterwards.
            s.Dispose()
        End Try
    End Sub
End Class
