' Builds the monthly site-hits summary from per-page monthly hit data in SQL Server for SharePoint
' webs chosen by `_reportScope`. It runs in four phases. First,
' `WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog` runs for each web in scope. Next, the columns
' of the `SiteHitsSummaryMonthlyUsage` table are made to match those of `PageHitsMonthlyUsage`.
' Then, for each web, the page-hit rows at or below its path are summed into summary rows and
' deleted. Last, a shared helper is called on the summary's count columns. The table names all
' carry the `TaskTableName` suffix, and most work shares one connection, `appConnection`.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
#Region "Member Variables"

#End Region

    'This procedure is used to Monthly SiteHitsSummary data
    Private Sub WriteMonthlySummary(ByVal spSubweb As SPWeb)
        ' The method takes ownership of `spSubweb`, which is disposed in `Finally`, so the caller
        ' must not use it afterwards. A failure outside the per-URL `Try` blocks, such as during
        ' column sync or in scope 3, ends the rest of the run and is only logged.
        Try

            Dim commandtxt As String
            Dim UsagePageHitsValueList As List(Of String)
            Dim UsagePageHitsResultList As List(Of String)
            Dim UsagePageHitsAddedList As List(Of String)
            Dim columnstring As String

            UpdateProgressStatus2("Working on '" & _siteUrl & "'", 0)
            ' This connection carries the schema queries, the `ALTER TABLE` statements, and the
            ' summary inserts and deletes. Other connections are opened wherever a reader must
            ' stay open while more commands run.
            Using appConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")

                ' Scope 1 takes webs from the `ListOfURL` table, scope 2 from the shared
                ' `ListOfUrlToCalculateData` list, and scope 3 is the single web passed in. Any
                ' other value skips both the per-web phase and the summing phase, but the schema
                ' sync still runs.
                If _reportScope = 1 Then

                    Try
                        Using urlConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            Dim urlCount As Integer
                            ' `count([URL])` ignores nulls, so the `ListOfURL` walk below only
                            ' happens when `UsagePageHitsTable` has at least one non-null URL.
                            Using cmd As New SqlCommand("select count([URL]) from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "", urlConnection)
                                urlCount = CInt(cmd.ExecuteScalar())
                            End Using
                            If urlCount > 0 Then
                                ' Rows come newest ID first. Only column 2, `AbsoluteUrl`, is used
                                ' to open the site.
                                Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Pelvera.PELMEDOR.Common.TaskTableName & "]  order by ID desc", urlConnection)
                                    Using reader1 As SqlDataReader = cmd.ExecuteReader
                                        While reader1.Read
                                            Dim writtenURL As String
                                            writtenURL = String.Empty
                                            Try
                                                ' Cancelling only leaves this loop. The method still
                                                ' goes on to sync the columns and build the summary
                                                ' from whatever page-hit data exists.
                                                If NeedToCancelReportDataCollection2() = True Then
                                                    Exit While
                                                End If
                                                writtenURL = reader1.GetString(2)
                                                ' Each row gets its own `SPSite` and `SPWeb`, which
                                                ' are disposed at once. A bad URL or a failing web
                                                ' is logged with its URL, and the loop moves to the
                                                ' next row.
                                                Using siteCollection As New SPSite(writtenURL), WEB As SPWeb = siteCollection.OpenWeb()
                                                    WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog(WEB)
                                                End Using

                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", writtenURL, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                        End Using
                    Catch s As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 1", s.Message)
                    End Try
                End If

                If _reportScope = 2 Then
                    Try
                        ' `Reverse` changes the shared list in place. The second `Reverse` in the
                        ' summing phase turns it back, so this pass runs last-to-first, the
                        ' summing pass runs first-to-last, and the list ends in its starting
                        ' order. That holds only if nothing aborts the method between the two
                        ' calls.
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each strurl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                If NeedToCancelReportDataCollection2() = True Then
                                    Exit For
                                End If
                                Using siteCollection As New SPSite(strurl), WEB As SPWeb = siteCollection.OpenWeb()
                                    WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog(WEB)
                                End Using

                            Catch s As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2 loop", s.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                End If
                If _reportScope = 3 Then
                    ' Scope 3 uses the caller's web directly. It is not wrapped in `Using` here,
                    ' because `Finally` disposes it.
                    WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog(spSubweb)
                End If

                UsagePageHitsValueList = New List(Of String)
                ' Lists the column names of the page-hits table from the catalog views. If the
                ' table does not exist, `OBJECT_ID` yields NULL and the list stays empty.
                commandtxt = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                commandtxt += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                commandtxt += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                commandtxt += "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + "')"
                Using command = New SqlCommand(commandtxt, appConnection)
                    'Get the column names from the PageHitsMonthlyUsage table 
                    Using reader = command.ExecuteReader
                        'Add the column names into the List values 
                        While reader.Read
                            UsagePageHitsValueList.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                'Get the column names from the SiteHitsSummaryMonthlyUsage table
                UsagePageHitsResultList = New List(Of String)
                columnstring = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                columnstring += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                columnstring += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                columnstring += "WHERE c.object_id = OBJECT_ID('SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + "')"

                Using searchinusageTableADD = New SqlCommand(columnstring, appConnection)
                    Using searchinusageTableADDreader = searchinusageTableADD.ExecuteReader
                        While searchinusageTableADDreader.Read
                            UsagePageHitsResultList.Add(searchinusageTableADDreader.GetString(0))
                        End While
                    End Using
                End Using

                ' These two per-page columns have no place in a per-web summary. Removing them
                ' here means they are never added to the summary table, and are dropped from it if
                ' present.
                UsagePageHitsValueList.Remove("Page URL")
                UsagePageHitsValueList.Remove("Last Accessed Date")

                ' The working list starts as the summary table's current columns in catalog order.
                ' Columns are removed or appended below in step with the `ALTER TABLE` statements,
                ' so the list keeps tracking the table's column order.
                UsagePageHitsAddedList = New List(Of String)(UsagePageHitsResultList)

                Dim UsagePagelistToBeRemoved As List(Of String) = New List(Of String)()
                ' Example: the summary has `Web URL`, `Web Title`, `Total Hits`, `Old` and the
                ' page-hits table has `Page URL`, `Web URL`, `Web Title`, `Total Hits`, `New`,
                ' `Last Accessed Date`. Here `Old` is marked for dropping and `New` is added
                ' below, giving `Web URL`, `Web Title`, `Total Hits`, `New`.
                For Each UsagePageitem As String In UsagePageHitsResultList
                    If (Not UsagePageHitsValueList.Contains(UsagePageitem)) Then
                        UsagePageHitsAddedList.Remove(UsagePageitem)
                        UsagePagelistToBeRemoved.Add(UsagePageitem)
                    End If
                Next

                If UsagePagelistToBeRemoved.Count > 0 Then
                    For Each items As String In UsagePagelistToBeRemoved
                        Dim constraintCmd As String = String.Empty
                        constraintCmd = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        constraintCmd += " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        constraintCmd += " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        constraintCmd += " where c.Name =@columnName and t.name = @TableName"

                        ' Finds any default constraint on the column. SQL Server refuses to drop a
                        ' column while a default constraint depends on it, so the constraints must
                        ' go first.
                        Using cmdConstraint As New SqlCommand(constraintCmd, appConnection)
                            cmdConstraint.Parameters.AddWithValue("@columnName", items)
                            cmdConstraint.Parameters.AddWithValue("@TableName", "SiteHitsSummaryMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName)
                            Using readerConstraint As SqlDataReader = cmdConstraint.ExecuteReader()
                                If readerConstraint.HasRows Then
                                    While readerConstraint.Read
                                        ' A separate connection is needed because
                                        ' `readerConstraint` keeps `appConnection` busy. Without
                                        ' MARS, a second command on a connection with an open
                                        ' reader fails.
                                        Using conDropConstraints = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                                            ' Doubling `]` keeps the name valid inside bracket
                                            ' quoting. For example, `a]b` becomes `[a]]b]`.
                                            Using CmdToDropContsraints As New SqlCommand("ALTER TABLE [SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + "] DROP CONSTRAINT [" + readerConstraint.GetString(0).Replace("]", "]]") + "]  ", conDropConstraints)
                                                CmdToDropContsraints.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using

                        ' Runs only after the constraint reader is closed, so `appConnection` is
                        ' free again.
                        Using dropCMD As New SqlCommand("Alter table SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " drop column  [" + items.ToString.Replace("]", "]]") + "]  ", appConnection)
                            dropCMD.ExecuteNonQuery()
                        End Using
                    Next

                End If

                'Add the new columns into the table
                For Each item As String In UsagePageHitsValueList
                    ' New columns are appended to the table's end with default 0. The same name is
                    ' appended to the list's end, so the two stay in the same order.
                    If (Not UsagePageHitsAddedList.Contains(item)) Then
                        UsagePageHitsAddedList.Add(item)
                        Using cmdrow As New SqlCommand("Alter table SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " add " + " [" + item.Replace("]", "]]") + "]" + " " + "integer default 0 null ", appConnection)
                            cmdrow.ExecuteNonQuery()
                        End Using
                    End If
                Next

                Dim usagepagehitssumquery As String = String.Empty
                ' The first three entries are skipped because the fixed `[Web URL]`, `[Web
                ' Title]`, `SUM([Total Hits])` part of the insert fills them, so the summary table
                ' must start with those three columns in that order. Example: with `Web URL`, `Web
                ' Title`, `Total Hits`, `Jan`, `Feb`, this builds `,sum([Jan]) as [Jan],sum([Feb])
                ' as [Feb]`.
                If UsagePageHitsAddedList.Count > 3 Then
                    For usagevar As Integer = 3 To UsagePageHitsAddedList.Count - 1
                        usagepagehitssumquery = usagepagehitssumquery & ",sum([" & UsagePageHitsAddedList(usagevar).Replace("]", "]]") & "])" & " as " & "[" & UsagePageHitsAddedList(usagevar).Replace("]", "]]") & "]"
                    Next
                End If
                If _reportScope = 1 Then
                    Try
                        Using urlConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            ' The reader is kept on `urlConnection` so `appConnection` stays free
                            ' for the insert and delete run inside the loop. Unlike the first
                            ' pass, there is no row-count gate and no cancel check here.
                            Using cmd As New SqlCommand("select distinct  AbsoluteUrl,id from [ListOfURL" + Pelvera.PELMEDOR.Common.TaskTableName + "]  order by ID desc", urlConnection)
                                Using reader1 As SqlDataReader = cmd.ExecuteReader
                                    While reader1.Read
                                        Dim writtenURL As String
                                        Dim absoluteUrl As String
                                        absoluteUrl = String.Empty
                                        writtenURL = String.Empty
                                        Try
                                            absoluteUrl = reader1.GetString(0)
                                            Dim myurl As Uri = New Uri(absoluteUrl)
                                            writtenURL = myurl.AbsolutePath

                                            ' The insert names no target columns, so values land
                                            ' by position. The aliases do not matter, but the
                                            ' summary table's column order must match `[Web URL]`,
                                            ' `[Web Title]`, total, then the order of the working
                                            ' list. Rows matching the web's own path or the
                                            ' `UrlsBelow` pattern are grouped by the web URL and
                                            ' title stored on the page-hit rows, not by the loop's
                                            ' URL.
                                            Using cmdi As New SqlCommand("insert into SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " select [Web URL],[Web Title],SUM([Total Hits]) as [TotalHits]" + usagepagehitssumquery + " " + "from PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " where ([page url] = @pageUrl or [page url] like @pageUrlBelow escape '\')  group by [Web URL],[Web Title]", appConnection)
                                                cmdi.Parameters.AddWithValue("@pageUrl", writtenURL.TrimEnd("/"c))
                                                cmdi.Parameters.AddWithValue("@pageUrlBelow", UrlsBelow(writtenURL))
                                                cmdi.ExecuteNonQuery()
                                            End Using


                                            ' Deleting right after summing means a later URL whose
                                            ' pattern also matches these rows cannot count them
                                            ' again. Each page-hit row is summed at most once per
                                            ' run, under the first matching URL in loop order.
                                            ' That is why the ID-descending order here, and the
                                            ' list order in scope 2, decide where overlapping
                                            ' paths are counted.
                                            Using cmd1 As New SqlCommand("Delete from PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " where ([page url] = @pageUrl or [page url] like @pageUrlBelow escape '\') ", appConnection)
                                                cmd1.Parameters.AddWithValue("@pageUrl", writtenURL.TrimEnd("/"c))
                                                cmd1.Parameters.AddWithValue("@pageUrlBelow", UrlsBelow(writtenURL))
                                                cmd1.ExecuteNonQuery()
                                            End Using

                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", writtenURL, ex.Message)
                                        End Try
                                    End While
                                End Using
                            End Using
                        End Using
                    Catch s As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 1", s.Message)
                    End Try
                End If

                If _reportScope = 2 Then
                    Try
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each strurl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                ' Only the path is matched, as in scope 1, so the pattern is
                                ' the server-relative path and the paths below it.
                                Dim myurl As Uri = New Uri(strurl)
                                Dim writtenURL As String = myurl.AbsolutePath
                                ' Same positional insert as in scope 1. `writtenURL` is the
                                ' server-relative path, and `@pageUrl` drops its trailing slash so
                                ' the root of the web matches exactly.
                                Using cmd As New SqlCommand("insert into SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " select [Web URL],[Web Title],SUM([Total Hits]) as [Total Hits]" + usagepagehitssumquery + " " + "from PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " where ([page url] = @pageUrl or [page url] like @pageUrlBelow escape '\')  group by [Web URL],[Web Title]", appConnection)
                                    cmd.Parameters.AddWithValue("@pageUrl", writtenURL.TrimEnd("/"c))
                                    cmd.Parameters.AddWithValue("@pageUrlBelow", UrlsBelow(writtenURL))
                                    cmd.ExecuteNonQuery()
                                End Using


                                ' Removes the rows just summed so that later list entries that
                                ' overlap cannot sum them again.
                                Using cmd1 As New SqlCommand("Delete from PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " where ([page url] = @pageUrl or [page url] like @pageUrlBelow escape '\') ", appConnection)
                                    cmd1.Parameters.AddWithValue("@pageUrl", writtenURL.TrimEnd("/"c))
                                    cmd1.Parameters.AddWithValue("@pageUrlBelow", UrlsBelow(writtenURL))
                                    cmd1.ExecuteNonQuery()
                                End Using

                            Catch s As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2 loop", s.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                End If
                If _reportScope = 3 Then
                    Dim writtenurl As String
                    ' `ServerRelativeUrl` is already a path, so no `Uri` parsing is needed. This
                    ' scope has no inner `Try`, so a failure here goes to the outer handler and
                    ' skips the final step.
                    writtenurl = spSubweb.ServerRelativeUrl
                    Using cmd As New SqlCommand("insert into SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " select [Web URL],[Web Title],SUM([Total Hits]) as [Total Hits]" + usagepagehitssumquery + " " + "from PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " where ([page url] = @pageUrl or [page url] like @pageUrlBelow escape '\')  group by [Web URL],[Web Title]", appConnection)
                        cmd.Parameters.AddWithValue("@pageUrl", writtenurl.TrimEnd("/"c))
                        cmd.Parameters.AddWithValue("@pageUrlBelow", UrlsBelow(writtenurl))
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd1 As New SqlCommand("Delete from PageHitsMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + " where ([page url] = @pageUrl or [page url] like @pageUrlBelow escape '\') ", appConnection)
                        cmd1.Parameters.AddWithValue("@pageUrl", writtenurl.TrimEnd("/"c))
                        cmd1.Parameters.AddWithValue("@pageUrlBelow", UrlsBelow(writtenurl))
                        cmd1.ExecuteNonQuery()
                    End Using

                End If

                ' The list is rebuilt from the catalog so the final step sees the table as it now
                ' is, after the drops and adds.
                UsagePageHitsAddedList.Clear()

                Dim columnstring1 As String
                columnstring1 = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                columnstring1 += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                columnstring1 += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                columnstring1 += "WHERE c.object_id = OBJECT_ID('SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName + "')"
                Using searchinusageTableADD = New SqlCommand(columnstring1, appConnection)
                    Using searchinusageTableADDreader = searchinusageTableADD.ExecuteReader
                        While searchinusageTableADDreader.Read
                            UsagePageHitsAddedList.Add(searchinusageTableADDreader.GetString(0))
                        End While
                    End Using
                End Using

                ' The two text columns are taken out, leaving every other summary column,
                ' including `Total Hits` and the added count columns, for the call below.
                UsagePageHitsAddedList.Remove("Web URL")
                UsagePageHitsAddedList.Remove("Web Title")

                ' Called once per run, after all scopes have inserted, on the whole summary table
                ' with the remaining column names.
                Pelvera.PELMEDOR.CommonFunctions.UpdateTableNullValuesToZero(appConnection, UsagePageHitsAddedList, "SiteHitsSummaryMonthlyUsage" + Pelvera.PELMEDOR.Common.TaskTableName)

            End Using
        Catch ex As Exception
            ' Logging `spSubweb.Url` here means the failure is tied to the web passed in, even in
            ' scopes 1 and 2, where the failing step may concern another URL.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB()", ex.Message + vbTab + spSubweb.Url)
        Finally
            'Always properly dispose any SharePoint objects you create
            spSubweb.Dispose()
        End Try

    End Sub

End Class
