' Copies usage-hit rows of the task's listed URLs out of staging tables, and writes page-hit
' report data for the webs in the report scope. All tables are named with Common.TaskTableName as
' a suffix. The two Initial methods create their target table if it is missing, then walk the
' ListOfURL table: they copy the matching staging rows when the URL is selected and delete those
' rows from staging in either case. The two Info methods pick webs by _reportScope and pass each
' one to a per-web writer. The monthly one then drops unneeded report columns. Most failures are
' logged and not rethrown.
#Region " Imports "

Imports System.Text
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports System.Web
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

#End Region

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region " Methods "

    ''' <summary>
    ''' Copies the usage hits of the listed sites into the page hits table of the task.
    ''' </summary>
    ''' <param name="site">SPWeb Definition Object</param>
    ''' <param name="lstUserWise">Selected URLs, or "All"</param>
    Private Sub WritePageHitsInitial(ByVal site As SPWeb, ByVal lstUserWise As List(Of String))
        ' Any failure outside the per-row handler, such as opening the connection or creating the
        ' table, ends the whole method and is only logged with the web's URL.
        Try
            ' This connection runs the DDL, inserts and deletes. The reader below has its own
            ' connection, because an open SqlDataReader keeps its connection busy until it is
            ' closed.
            Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                ' The table is created once per task. If it already exists it is kept as it is, so
                ' a later report name does not change its layout.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "UsagePageHitsTable" + Common.TaskTableName, "") = False Then
                    ' The three monthly reports get the four-column layout. Every other report
                    ' gets the seven-column layout, and the "select *" copy needs the staging
                    ' table to match whichever layout exists.
                    If Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Then
                        Dim command As New SqlCommand("Create Table UsagePageHitsTable" + Common.TaskTableName + " ( [URL] varchar(max),[UserName] varchar(max),[RecentDate] datetime,[RecentDayHits] integer)", connection)
                        Using command
                            command.ExecuteNonQuery()
                        End Using
                    Else
                        Dim command As New SqlCommand("Create Table UsagePageHitsTable" + Common.TaskTableName + " ( [URL] varchar(max),[UserName] varchar(max),[TotalHits] integer,[RecentDate] datetime,[RecentDayHits] integer,[Last31DayHits] integer, [GetMethodCount] integer)", connection)
                        Using command
                            command.ExecuteNonQuery()
                        End Using
                    End If
                End If
                Using conn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    ' Processing goes in descending ID order. Each pass deletes what it matched,
                    ' so a staging row goes only to the first listed URL whose path covers it. For
                    ' example, if "/sites/a" is read before "/sites/a/b", the rows of "/sites/a/b"
                    ' are already gone when its turn comes.
                    Dim com As New SqlCommand("select DISTINCT AbsoluteUrl, ID from [ListOfURL" + Common.TaskTableName + "]  order by ID desc", conn)
                    Using com
                        ' True only when the list holds exactly one entry, "All", and then every
                        ' URL qualifies. With an empty list nothing is copied, but the deletes
                        ' below still run.
                        Dim FilterbyUser As Boolean = lstUserWise.Count = 1 AndAlso lstUserWise(0) = "All"
                        Using rdr As SqlDataReader = com.ExecuteReader()
                            Dim webUrl As String = String.Empty
                            Dim newWebUrl As String = String.Empty
                            While rdr.Read()
                                Dim strwebUrl As String = String.Empty
                                Try
                                    webUrl = rdr.GetString(0)
                                    ' A relative or malformed URL makes the Uri constructor throw.
                                    ' The catch below logs it and skips both the copy and the
                                    ' delete for that row.
                                    Dim newUri As New Uri(webUrl)
                                    newWebUrl = newUri.AbsolutePath
                                    newWebUrl = HttpUtility.UrlDecode(newWebUrl)
                                    ' The selection is compared with the raw AbsoluteUrl from the
                                    ' table, not the decoded path, so a selected URL must be
                                    ' written exactly as stored.
                                    If FilterbyUser OrElse lstUserWise.Contains(webUrl) Then
                                        ' The match takes the path and the paths below it, so
                                        ' "/sites/a" does not take rows of "/sites/ab". The "select *" needs
                                        ' UsageHitsTable to have the same column count and
                                        ' order as the layout created above.
                                        Using sqlCom As New SqlCommand("Insert into UsagePageHitsTable" + Common.TaskTableName + " select * from UsageHitsTable" + Common.TaskTableName + " where ([URL] = @url or [URL] like @urlBelow escape '\')", connection)
                                            sqlCom.Parameters.AddWithValue("@url", newWebUrl)
                                            sqlCom.Parameters.AddWithValue("@urlBelow", UrlsBelow(newWebUrl))
                                            sqlCom.ExecuteNonQuery()
                                        End Using
                                    End If
                                    ' Runs whether or not the URL was selected, so rows of an
                                    ' unselected URL are removed and no later covering URL can
                                    ' copy them.
                                    Using sqlCom As New SqlCommand("delete from UsageHitsTable" + Common.TaskTableName + " where ([URL] = @url or [URL] like @urlBelow escape '\')", connection)
                                        sqlCom.Parameters.AddWithValue("@url", newWebUrl)
                                        sqlCom.Parameters.AddWithValue("@urlBelow", UrlsBelow(newWebUrl))
                                        sqlCom.ExecuteNonQuery()
                                    End Using
                                Catch ex As Exception
                                    ' Logs the filter flag and both URL forms, then the loop
                                    ' continues with the next row.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInitialIntoDB()", "Filtering unwanted entries", FilterbyUser, webUrl, newWebUrl, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInitialIntoDB()", ex.Message + vbTab + site.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the users' total hits of the listed sites into the site hits table of the task.
    ''' </summary>
    ''' <param name="site">SPWeb Definition Object</param>
    ''' <param name="lstUserWise">Selected URLs, or "All"</param>
    Private Sub WriteSiteHitsInitial(ByVal site As SPWeb, ByVal lstUserWise As List(Of String))
        Try
            Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "UsageSiteHitsTable" + Common.TaskTableName, "") = False Then
                    ' The site-hits table has a fixed six-column layout that does not depend on
                    ' the report name, and it is created only when missing.
                    Dim cmd As New SqlCommand("Create Table UsageSiteHitsTable" + Common.TaskTableName + " (  [URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer,[GetMethodCount] Integer)", connection)
                    Using cmd
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' A second connection carries the reader, so the insert and delete commands can
                ' run on the first one while rows are being read.
                Using conn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")

                    Dim sqlCmd As New SqlCommand("select DISTINCT AbsoluteUrl, ID from [ListOfURL" + Common.TaskTableName + "]  order by ID desc", conn)
                    Using sqlCmd
                        ' True only for a list of exactly one "All" entry, which selects every
                        ' URL. Any other list selects by exact AbsoluteUrl match.
                        Dim _FilterbyUser As Boolean = lstUserWise.Count = 1 AndAlso lstUserWise(0) = "All"
                        Using rdr As SqlDataReader = sqlCmd.ExecuteReader()
                            Dim url As String = String.Empty
                            Dim newUrl As String = String.Empty
                            While rdr.Read()
                                Try
                                    url = rdr.GetString(0)
                                    ' An invalid URL throws here and is logged below, and the
                                    ' staging rows for that URL are left untouched.
                                    Dim newUri As New Uri(url)
                                    newUrl = newUri.AbsolutePath
                                    newUrl = HttpUtility.UrlDecode(newUrl)
                                    If _FilterbyUser OrElse lstUserWise.Contains(url) Then
                                        ' The "select *" needs UsersTotalHitsTable to have the
                                        ' same six columns, in the same order, as the table
                                        ' created above.
                                        Using sqlCom As New SqlCommand("Insert into UsageSiteHitsTable" + Common.TaskTableName + " select * from UsersTotalHitsTable" + Common.TaskTableName + " where ([URL] = @url or [URL] like @urlBelow escape '\')", connection)
                                            sqlCom.Parameters.AddWithValue("@url", newUrl)
                                            sqlCom.Parameters.AddWithValue("@urlBelow", UrlsBelow(newUrl))
                                            sqlCom.ExecuteNonQuery()
                                        End Using
                                    End If
                                    ' Removes the matched rows even when the URL was not selected,
                                    ' as the page-hits copy does, so the first covering URL in
                                    ' ID-descending order claims them.
                                    Using sqlCom As New SqlCommand("delete from UsersTotalHitsTable" + Common.TaskTableName + " where ([URL] = @url or [URL] like @urlBelow escape '\')", connection)
                                        sqlCom.Parameters.AddWithValue("@url", newUrl)
                                        sqlCom.Parameters.AddWithValue("@urlBelow", UrlsBelow(newUrl))
                                        sqlCom.ExecuteNonQuery()
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsInitialIntoDB()", "Filtering unwanted entries", _FilterbyUser, url, newUrl, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsInitialIntoDB()", ex.Message + vbTab + site.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page hits information of the webs in the report scope.
    ''' </summary>
    ''' <param name="site">SPWeb Definition Object</param>
    Private Sub WritePageHitsInfo(ByVal site As SPWeb)
        Dim count As Integer
        Try
            Message("Working on '" + _targetUrl + "'", 0)
            ' IIS-log based reports go through SavePageHitsFromIisLog per web, chosen by scope.
            ' Any other report hands the given web to SavePageHitsFromUsageData.
            If Common.IISLogBasedUsageReport Then
                ' Scope 1 takes the webs from the ListOfURL table. If UsagePageHitsTable has no
                ' rows, or is missing and the count query throws, no web is processed.
                If _reportScope = 1 Then
                    Dim sqlConnection As SqlConnection
                    Try
                        sqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                        Using com As New SqlCommand("select count([URL]) from UsagePageHitsTable" + Common.TaskTableName + "", sqlConnection)
                            count = CType(com.ExecuteScalar(), Integer)
                        End Using
                        If count > 0 Then
                            ' Column 2 is AbsoluteUrl, and it is the value opened as a site below.
                            Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" + Common.TaskTableName + "]  order by ID desc", sqlConnection)
                                Using rdr As SqlDataReader = cmd.ExecuteReader()
                                    While rdr.Read()
                                        Dim update As String = String.Empty
                                        Try

                                            ' Checked before each web, so a stop request ends the
                                            ' loop between webs and never in the middle of one.
                                            If Terminated() Then Exit While
                                            update = rdr.GetString(2)

                                            ' Each web and its site collection are disposed once
                                            ' they are written. A URL that cannot be opened is
                                            ' logged and the loop moves on.
                                            Using siteCollection As New SPSite(update), web As SPWeb = siteCollection.OpenWeb()

                                                SavePageHitsFromIisLog(web)
                                            End Using

                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Processing usage page hits for every web", update, ex.Message)
                                        End Try
                                    End While

                                End Using


                            End Using
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 1", ex.Message)
                    Finally
                        ' OpenConnection may throw before the assignment, leaving the variable
                        ' Nothing, so it is checked before being disposed.
                        If sqlConnection IsNot Nothing Then
                            sqlConnection.Dispose()
                        End If

                    End Try
                ElseIf _reportScope = 2 Then
                    Try
                        ' Reverse works in place on the shared list. Each call flips the order for
                        ' every later reader, so a second caller, including the monthly method,
                        ' sees the original order again.
                        Common.ListOfUrlToCalculateData.Reverse()
                        For Each lineCount As String In Common.ListOfUrlToCalculateData
                            If Terminated() Then Exit For
                            Try
                                Using siteCollection As New SPSite(lineCount), Web As SPWeb = siteCollection.OpenWeb()


                                    SavePageHitsFromIisLog(Web)

                                End Using

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try

                        Next lineCount

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf _reportScope = 3 Then
                    ' Scope 3 writes only the web passed in. Any scope other than 1, 2 or 3 writes
                    ' nothing.
                    SavePageHitsFromIisLog(site)
                End If
            Else
                SavePageHitsFromUsageData(site)
            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB()", ex.Message + vbTab + site.Url)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the monthly page hits information of the webs in the report scope to database.
    ''' </summary>
    ''' <param name="site">SPWeb Definition Object</param>
    Private Sub WriteMonthlyPageHitsInfo(ByVal site As SPWeb)
        ' Builds the monthly data web by web as WritePageHitsInfo does, then prunes the columns of
        ' the PageHitsMonthlyUsage table and turns the nulls in the remaining numeric columns to
        ' zero.
        Try
            Dim count As Integer
            Dim sSql As String
            Message("Working on '" + _targetUrl + "'", 0)
            Dim arrColumns As New List(Of String)
            ' Scope 1 walks the ListOfURL table, but only when UsagePageHitsTable has rows. A
            ' missing table throws and is logged as a scope 1 failure.
            If _reportScope = 1 Then
                Try

                    Dim conn As SqlConnection
                    conn = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    Using conn
                        Using cmd As New SqlCommand("select count([URL]) from UsagePageHitsTable" + Common.TaskTableName + "", conn)
                            count = CType(cmd.ExecuteScalar(), Integer)
                        End Using
                        If count > 0 Then
                            Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" + Common.TaskTableName + "]  order by ID desc", conn)
                                Using rdr As SqlDataReader = cmd.ExecuteReader()
                                    While rdr.Read()
                                        Dim update As String = String.Empty
                                        Try
                                            ' A stop request ends the loop before the next web is
                                            ' opened. The column pruning below still runs
                                            ' afterwards.
                                            If Terminated() Then Exit While
                                            update = rdr.GetString(2)

                                            Using siteCollection As New SPSite(update), web As SPWeb = siteCollection.OpenWeb()
                                                WriteMonthlyPageHits(web)
                                            End Using
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Processing usage page hits for every web", update, ex.Message)
                                        End Try
                                    End While

                                End Using
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 1", ex.Message)
                End Try
            ElseIf _reportScope = 2 Then
                Try
                    ' Flips the shared list in place again. If WritePageHitsInfo has already
                    ' reversed it, this loop runs in the list's original order.
                    Common.ListOfUrlToCalculateData.Reverse()
                    For Each lineCount As String In Common.ListOfUrlToCalculateData
                        Try
                            If Terminated() Then Exit For
                            Using siteCollection As New SPSite(lineCount), Web As SPWeb = siteCollection.OpenWeb()

                                WriteMonthlyPageHits(Web)

                            End Using

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2 loop", ex.Message)
                        End Try

                    Next lineCount

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2", ex.Message)
                End Try

            ElseIf _reportScope = 3 Then
                WriteMonthlyPageHits(site)
            End If
            ' Runs for every scope once the per-web writes are done, and reads the current column
            ' names of the monthly table.
            arrColumns.Clear()
            sSql = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
            sSql = sSql + "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
            sSql = sSql + "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
            ' If the monthly table does not exist, OBJECT_ID returns NULL, no names are read, and
            ' nothing is dropped.
            sSql = sSql + "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" + Common.TaskTableName + "')"

            Dim _connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
            Using _connection
                Using cmd As New SqlCommand(sSql, _connection)
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            arrColumns.Add(dr.GetString(0))
                        End While
                    End Using
                End Using

                ' The loop walks this copy because it removes names from arrColumns, and changing
                ' a List during For Each over it throws.
                Dim lstOriginalColumns As New List(Of String)(arrColumns)

                Dim lstColumnsToBeDeleted As New List(Of String)
                For Each columnName As String In lstOriginalColumns
                    ' A column is kept if RetainedColumns has it or it is one of the five fixed
                    ' columns. Every other column is dropped from the table.
                    If Not (RetainedColumns.Contains(columnName) Or columnName = "Web URL" Or columnName = "Web Title" Or columnName = "Page URL" Or columnName = "Last Accessed Date" Or columnName = "Total Hits") Then
                        lstColumnsToBeDeleted.Add(columnName)
                        arrColumns.Remove(columnName)
                    End If
                Next columnName

                If lstColumnsToBeDeleted.Count > 0 Then
                    ' SQL Server refuses to drop a column that still has a default constraint, so
                    ' any such constraint is dropped first.
                    For Each column As String In lstColumnsToBeDeleted
                        Dim sSql1 As String = String.Empty
                        sSql1 = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        sSql1 = sSql1 + " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        sSql1 = sSql1 + " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        sSql1 = sSql1 + " where c.Name = @columnName and df.parent_object_id = OBJECT_ID(@tableName)"
                        Using cmd1 As New SqlCommand(sSql1, _connection)
                            cmd1.Parameters.AddWithValue("@columnName", column)
                            cmd1.Parameters.AddWithValue("@tableName", "PageHitsMonthlyUsage" + Common.TaskTableName)
                            Using dr1 As SqlDataReader = cmd1.ExecuteReader
                                If dr1.HasRows = True Then
                                    While dr1.Read
                                        ' A separate connection runs the ALTER, because dr1 still
                                        ' holds _connection open while it reads.
                                        Dim conn As SqlConnection
                                        conn = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                        Using conn
                                            ' Closing brackets in the name are doubled so the
                                            ' bracketed identifier stays intact. For example,
                                            ' "a]b" becomes "[a]]b]".
                                            Using cmd As New SqlCommand("ALTER TABLE [PageHitsMonthlyUsage" + Common.TaskTableName + "] DROP CONSTRAINT [" + dr1.GetString(0).Replace("]", "]]") + "]  ", conn)
                                                cmd.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        ' The column name is escaped the same way as the constraint name above.
                        Using cmds As New SqlCommand("Alter table PageHitsMonthlyUsage" + Common.TaskTableName + " drop column  [" + column.Replace("]", "]]") + "]  ", _connection)
                            cmds.ExecuteNonQuery()
                        End Using
                    Next
                End If

                ' The four text and date columns are taken out, so only "Total Hits" and the
                ' retained columns get their nulls set to zero. Removing a name that is not
                ' present does nothing.
                arrColumns.Remove("Web URL")
                arrColumns.Remove("Web Title")
                arrColumns.Remove("Page URL")
                arrColumns.Remove("Last Accessed Date")
                CommonFunctions.UpdateTableNullValuesToZero(_connection, arrColumns, "PageHitsMonthlyUsage" + Common.TaskTableName)

            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlyPageHitsInfoIntoDB()", ex.Message + vbTab + site.Url)
        Finally
            ' Disposes the web passed in, even after an error and even when scope 1 or 2 never
            ' used it, so the caller must not use it after this call.
            site.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The LIKE pattern (ESCAPE '\') of the URLs below a path: a "_", "%" or "[" in the path
    ''' matches only itself.
    ''' </summary>
    Private Shared Function UrlsBelow(ByVal path As String) As String
        ' The backslash is escaped first, so the escapes added afterwards are not doubled. For
        ' example, "/sites/a_b/" is trimmed to "/sites/a_b" and becomes "/sites/a\_b/%". An empty
        ' path or "/" gives "/%", which matches every path that starts with "/".
        Return path.TrimEnd("/"c).Replace("\", "\\").Replace("%", "\%").Replace("_", "\_").Replace("[", "\[") & "/%"
    End Function
#End Region

End Class
