' Rolls per-page monthly hit rows up into per-web, per-user visitor rows in SQL tables whose names
' all end in PELMEDOR.Common.TaskTableName. First it calls WriteMonthlySiteVisitorsSummary for a
' set of webs chosen by _reportScope: every web listed in the ListOfURL task table (1), every URL
' in the shared PELMEDOR.Common.ListOfUrlToCalculateData (2), or only the passed web (3). Next it
' makes the columns of SiteVisitorsMonthlyUsage match those of PageHitsMonthlyUsage, dropping
' extra columns and adding missing ones as integers. For each web in the same scope, it then
' copies the page rows whose Page URL starts with that web's path into the visitor table, grouped
' by web, title and user with the hit columns summed, and deletes them from the page table. Last,
' it re-reads the visitor columns and passes the non-key ones to UpdateTableNullValuesToZero.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Imports PELMEDOR = Pelvera.PELMEDOR

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region " Calculating Data for Matrix report "


    ''' <summary>
    ''' The Finally disposes safewebName on every path, so the caller must not use that web after
    ''' this returns. A _reportScope other than 1, 2 or 3 skips the summaries and the roll-up, but
    ''' the column alignment and the final call still run.
    ''' </summary>
    Private Sub WriteMonthlySiteVisitorsToDb(ByVal safewebName As SPWeb)

        Try

            WriteTraceLevel1("Working on '" & _targetUrl & "'", 0)
            ' globalConnection runs the schema queries, the ALTER TABLE statements and the roll-up
            ' inserts and deletes. Readers that stay open while other commands run get their own
            ' connections below, because one SqlConnection serves only one open reader at a time
            ' unless multiple active result sets are enabled.
            Using globalConnection = PELMEDOR.Data.OpenConnection(PELMEDOR.Common.AppDatabaseName)

                Dim WebUrl As String = safewebName.ServerRelativeUrl

#Region " For extremly large farm"

                ' Scope 1 reads its webs from the ListOfURL task table, and only when
                ' UsagePageHitsTable for this task has at least one row. With zero rows no summary
                ' is written here.
                If _reportScope = 1 Then 'processing usagePageHitsTable
                    Try

                        ' A separate connection keeps the reader below open for the whole loop,
                        ' independent of globalConnection.
                        Using safeConnection = PELMEDOR.Data.OpenConnection(PELMEDOR.Common.AppDatabaseName)
                            Dim recordCount As Integer
                            Using countCommand = New System.Data.SqlClient.SqlCommand("select count([URL]) from UsagePageHitsTable" & PELMEDOR.Common.TaskTableName & "", safeConnection)
                                recordCount = CInt(countCommand.ExecuteScalar)
                            End Using
                            If (recordCount > 0) Then
                                'getting list of unique url's to process
                                Using ListOfWebSelectCommand = New System.Data.SqlClient.SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & PELMEDOR.Common.TaskTableName & "]  order by ID desc", safeConnection)
                                    ' Rows arrive highest ID first. Only column 2, AbsoluteUrl, is
                                    ' used. SQL Server requires ORDER BY items to appear in the
                                    ' select list when SELECT DISTINCT is used, which is why id is
                                    ' selected.
                                    Using dr = ListOfWebSelectCommand.ExecuteReader
                                        While dr.Read

                                            Dim safewebUrl As String = String.Empty
                                            Try
                                                ' IfStop is checked before each web. A stop request
                                                ' ends this loop, but the column alignment and
                                                ' roll-up that follow still run.
                                                If IfStop Then Exit While
                                                safewebUrl = dr.GetString(2)

                                                ' The SPSite and the SPWeb it opens are disposed at
                                                ' the end of every iteration, so only one site is
                                                ' held open at a time.
                                                Using safesite = New Microsoft.SharePoint.SPSite(safewebUrl), safeweb = safesite.OpenWeb
                                                    WriteMonthlySiteVisitorsSummary(safeweb)
                                                End Using

                                            Catch ex As Exception
                                                ' A failure on one web is logged with its URL and
                                                ' the loop moves on to the next row. If GetString
                                                ' itself failed, safewebUrl is still empty in the
                                                ' log.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Processing usage page hits for every web", safewebUrl, ex.Message)
                                            End Try


                                        End While

                                    End Using
                                End Using
                            End If
                        End Using


                    Catch ex As Exception
                        ' After logging, execution falls through to the column alignment, so a
                        ' failed scope-1 pass still reaches the roll-up.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 1", ex.Message)
                    End Try

#End Region

                ElseIf _reportScope = 2 Then 'processing SharedURLtoCALCULATE


#Region " For medium farm"


                    Try


                        ' Reverse works in place on the shared list, so the summaries run in the
                        ' opposite order to the stored one. The list stays reversed until the
                        ' second Reverse in the roll-up below.
                        PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each safewebUrl In PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                If IfStop Then Exit For

                                Using safesite = New Microsoft.SharePoint.SPSite(safewebUrl), safeweb = safesite.OpenWeb
                                    WriteMonthlySiteVisitorsSummary(safeweb)
                                End Using

                            Catch ex As Exception
                                ' Unlike scope 1, a per-URL failure here is logged without the
                                ' URL, and the loop continues.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try


                        Next

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2", ex.Message)
                    End Try

#End Region
                ElseIf _reportScope = 3 Then

                    ' Scope 3 summarizes only the web passed in; there is no IfStop check.
                    WriteMonthlySiteVisitorsSummary(safewebName)

                End If

                ' Despite their names, both lists hold column names. The first takes those of
                ' PageHitsMonthlyUsage, the second those of SiteVisitorsMonthlyUsage.
                Dim ListOfAllUrl As New List(Of String)
                Dim ListOfUsageMonthlyUrl As New List(Of String)

                'GETTING LIST OF ALL THE COLUMNS OF THE TEMPORARY TABLE
                Dim strQueryAllUrlData As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                ' Only c.name is read and the LEFT joins add no filter, so a column that belongs
                ' to several indexes comes back once per index.
                strQueryAllUrlData += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                strQueryAllUrlData += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                ' If the task table does not exist, OBJECT_ID yields NULL and the reader returns
                ' no rows.
                strQueryAllUrlData += "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "')"


                Using commandAllUrlData As New SqlClient.SqlCommand(strQueryAllUrlData, globalConnection)
                    Using drAllUrlData As SqlClient.SqlDataReader = commandAllUrlData.ExecuteReader()
                        While drAllUrlData.Read

                            ListOfAllUrl.Add(drAllUrlData.GetString(0))

                        End While
                    End Using
                End Using
                ' Page URL is used only in the WHERE clause of the roll-up, never as an output
                ' column, so it is taken out. List.Remove drops the first match only and does
                ' nothing when the name is absent.
                ListOfAllUrl.Remove("Page URL")

                'GETTING THE LIST OF ALL COLUMNS OF THE USAGE DUMP TAABLE
                Dim strQueryUsageMonthlyUrl As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                strQueryUsageMonthlyUrl += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                strQueryUsageMonthlyUrl += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                strQueryUsageMonthlyUrl += "WHERE c.object_id = OBJECT_ID('SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "')"


                Using commandUsageMonthlyUrl As New SqlClient.SqlCommand(strQueryUsageMonthlyUrl, globalConnection)
                    Using drUsageMonthlyUrl As SqlClient.SqlDataReader = commandUsageMonthlyUrl.ExecuteReader()
                        While drUsageMonthlyUrl.Read

                            ListOfUsageMonthlyUrl.Add(drUsageMonthlyUrl.GetString(0))

                        End While
                    End Using
                End Using




                ' The removals work on a copy, because removing from ListOfUsageMonthlyUrl while
                ' the For Each enumerates it would throw InvalidOperationException.
                Dim alteredListOfUsageMonthlyUrl As New List(Of String)(ListOfUsageMonthlyUrl)
                Dim ListOfDeletedcolUsageMonthly As New List(Of String)

                'FINDIN THE COLUMNS THAT ARE NOT PRESENT IN TEMP TABLE AND ARE PRESNT IN USAGE
                For Each col In ListOfUsageMonthlyUrl
                    ' List.Contains uses ordinal, case-sensitive string equality, so names that
                    ' differ only in case count as different columns.
                    If Not ListOfAllUrl.Contains(col) Then
                        alteredListOfUsageMonthlyUrl.Remove(col)
                        ListOfDeletedcolUsageMonthly.Add(col)

                    End If
                Next

                'DROPPING THOSE COLUMNS FROM USAGE
                If ListOfDeletedcolUsageMonthly.Count > 0 Then
                    For Each col In ListOfDeletedcolUsageMonthly


                        Dim usageColConstraintName As String = String.Empty

                        ' SQL Server will not drop a column that still has a default
                        ' constraint, so those constraints are removed first. The filter
                        ' matches on the column name within the visitor table.
                        usageColConstraintName = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        usageColConstraintName += " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        usageColConstraintName += " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        ' Both values are passed as parameters. The table name is compared against
                        ' sys.tables without its schema.
                        usageColConstraintName += " where c.Name = @columnName and t.name = @TableName"
                        Using SelectCommand = New System.Data.SqlClient.SqlCommand(usageColConstraintName.ToString, globalConnection)
                            SelectCommand.Parameters.AddWithValue("@columnName", col)
                            SelectCommand.Parameters.AddWithValue("@TableName", "SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName)
                            Using dr = SelectCommand.ExecuteReader
                                If dr.HasRows Then
                                    While dr.Read
                                        ' dr still holds globalConnection open, so each DROP
                                        ' CONSTRAINT runs on its own short-lived connection.
                                        Using safeConnection = PELMEDOR.Data.OpenConnection(PELMEDOR.Common.AppDatabaseName)
                                            ' Doubling ']' keeps the name one bracketed
                                            ' identifier, e.g. a]b becomes [a]]b].
                                            Using InsertDefaultConstraint = New System.Data.SqlClient.SqlCommand("ALTER TABLE [SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "] DROP CONSTRAINT [" & dr.GetString(0).Replace("]", "]]") & "]  ", safeConnection)
                                                InsertDefaultConstraint.ExecuteNonQuery()
                                            End Using

                                        End Using

                                    End While
                                End If
                            End Using
                        End Using
                        ' The column is dropped only after every default constraint found for it
                        ' has gone, since SQL Server refuses to drop a column that still has one.
                        Using insertCommand As New SqlClient.SqlCommand("Alter table SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & " drop column  [" & col.Replace("]", "]]") & "]  ", globalConnection)
                            insertCommand.ExecuteNonQuery()
                        End Using
                    Next

                End If
                For Each col In ListOfAllUrl
                    ' Each page-table column the visitor table lacks is added as a nullable
                    ' integer with default 0. Together with the drops above, both tables then
                    ' share the same set of column names.
                    If Not alteredListOfUsageMonthlyUrl.Contains(col) Then
                        ListOfUsageMonthlyUrl.Add(col)
                        Dim insertCommand As New SqlClient.SqlCommand("Alter table SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & " add  [" & col.Replace("]", "]]") & "] integer default 0 null ", globalConnection)
                        insertCommand.ExecuteNonQuery()
                    End If
                Next col

                ' Entries from index 5 on are taken as the hit columns. The first five, after Page
                ' URL is removed, stand for the fixed columns selected by name in the roll-up.
                Dim columnsString As String = String.Empty

                'GENERATING COLUMNS LIST
                For i As Integer = 5 To ListOfAllUrl.Count - 1

                    ' With extra columns X and Y, the string becomes "sum([X]) as [X],sum([Y]) as
                    ' [Y],"; the trailing comma is cut next.
                    columnsString &= "sum([" & ListOfAllUrl(i).Replace("]", "]]") & "]) as [" & ListOfAllUrl(i).Replace("]", "]]") & "],"
                Next
                ' If there is no column past index 4, columnsString is empty and LastIndexOf
                ' returns -1. Remove then throws ArgumentOutOfRangeException, which is handled by
                ' the outer Catch and skips the roll-up.
                columnsString = columnsString.Remove(columnsString.LastIndexOf(","))

                If _reportScope = 1 Then

                    Try
                        Using safeConnectionforURL = PELMEDOR.Data.OpenConnection(PELMEDOR.Common.AppDatabaseName)

                            ' When the page table for this task is empty, the scope-1 roll-up is
                            ' skipped entirely.
                            Dim CountPageHitsMonthlyUsageCommand As New SqlClient.SqlCommand("select count([Web URL]) from PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "", safeConnectionforURL)
                            Dim intPageHitsMonthlyUsageCount As Integer
                            Using CountPageHitsMonthlyUsageCommand
                                intPageHitsMonthlyUsageCount = CInt(CountPageHitsMonthlyUsageCommand.ExecuteScalar)
                            End Using

                            If intPageHitsMonthlyUsageCount > 0 Then

                                ' The reader holds safeConnectionforURL while each insert and
                                ' delete runs on globalConnection, avoiding a second open reader
                                ' on one connection.
                                Using ListOfWebSelectCommand = New System.Data.SqlClient.SqlCommand("select distinct AbsoluteUrl,id from [ListOfURL" & PELMEDOR.Common.TaskTableName & "]  order by ID desc", safeConnectionforURL)
                                    Using dr = ListOfWebSelectCommand.ExecuteReader

                                        While dr.Read

                                            Dim safeUrl As String = String.Empty
                                            Dim strRelativeURLPart As String = String.Empty
                                            Try
                                                safeUrl = dr.GetString(0)
                                                Dim uri As System.Uri = New Uri(safeUrl)
                                                strRelativeURLPart = uri.AbsolutePath

                                                ' INSERT with no column list maps values by
                                                ' position. The select must therefore match the
                                                ' visitor table's column order: the three grouping
                                                ' keys, the latest date, the total, then each summed
                                                ' column.
                                                Using Insertcommand = New System.Data.SqlClient.SqlCommand("insert into SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "   select [Web URL],[Web Title],[UserName], MAX([Last Accessed Date]) as [Last Accessed Date],SUM([Total Hits]) as [Total Hits]," & columnsString & " FROM [PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "]   where [Page URL] like @urlPrefix group by [Web URL],[Web Title],[username]  ", globalConnection)
                                                    Insertcommand.Parameters.AddWithValue("@urlPrefix", strRelativeURLPart & "%")
                                                    Insertcommand.ExecuteNonQuery()

                                                End Using
                                                ' Deleting the copied rows stops a later, shorter
                                                ' prefix that also matches these pages from counting
                                                ' them again. The pattern has no trailing slash, so
                                                ' /sites/a% also takes pages under /sites/ab.
                                                Using DeleteCommand = New System.Data.SqlClient.SqlCommand("Delete from PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & " where [page url] like @urlPrefix ", globalConnection)
                                                    DeleteCommand.Parameters.AddWithValue("@urlPrefix", strRelativeURLPart & "%")
                                                    DeleteCommand.ExecuteNonQuery()

                                                End Using


                                            Catch ex As Exception
                                                ' The log records the server-relative path rather
                                                ' than the full URL. The loop continues with the
                                                ' next web.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", strRelativeURLPart, ex.Message)
                                            End Try

                                        End While

                                    End Using
                                End Using
                            End If

                        End Using

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 1", ex.Message)
                    End Try

                ElseIf _reportScope = 2 Then

                    Try


                        ' This second in-place Reverse restores the list to the order it had
                        ' before the first one. The roll-up therefore walks the webs opposite to
                        ' the summary loop.
                        PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each WebUrlToCalculate In PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                Dim strRelativeURLPart As String = String.Empty
                                ' A string that is not an absolute URI makes the Uri constructor
                                ' throw. The error is logged and only that entry is skipped.
                                Dim uri As System.Uri = New Uri(WebUrlToCalculate)
                                strRelativeURLPart = uri.AbsolutePath


                                Using Insertcommand = New System.Data.SqlClient.SqlCommand("insert into SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "   select [Web URL],[Web Title],[UserName], MAX([Last Accessed Date]) as [Last Accessed Date],SUM([Total Hits]) as [Total Hits]," & columnsString & " FROM [PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "]   where [Page URL] like @urlPrefix group by [Web URL],[Web Title],[username]  ", globalConnection)
                                    Insertcommand.Parameters.AddWithValue("@urlPrefix", strRelativeURLPart & "%")
                                    Insertcommand.ExecuteNonQuery()

                                End Using

                                Using DeleteCommand = New System.Data.SqlClient.SqlCommand("Delete from PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & " where [page url] like @urlPrefix ", globalConnection)
                                    DeleteCommand.Parameters.AddWithValue("@urlPrefix", strRelativeURLPart & "%")
                                    DeleteCommand.ExecuteNonQuery()

                                End Using

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try


                        Next

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2", ex.Message)
                    End Try


                ElseIf _reportScope = 3 Then


                    ' Scope 3 uses the server-relative URL directly as the prefix. For a root web
                    ' this is "/", so "/%" matches every page row in the table.
                    Dim WebUrlToCalculate As String = safewebName.ServerRelativeUrl


                    Using Insertcommand = New System.Data.SqlClient.SqlCommand("insert into SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "   select [Web URL],[Web Title],[UserName], MAX([Last Accessed Date]) as [Last Accessed Date],SUM([Total Hits]) as [Total Hits]," & columnsString & " FROM [PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "]   where [Page URL] like @urlPrefix group by [Web URL],[Web Title],[username]  ", globalConnection)
                        Insertcommand.Parameters.AddWithValue("@urlPrefix", WebUrlToCalculate & "%")
                        Insertcommand.ExecuteNonQuery()

                    End Using

                    Using DeleteCommand = New System.Data.SqlClient.SqlCommand("Delete from PageHitsMonthlyUsage" & PELMEDOR.Common.TaskTableName & " where [page url] like @urlPrefix ", globalConnection)
                        DeleteCommand.Parameters.AddWithValue("@urlPrefix", WebUrlToCalculate & "%")
                        DeleteCommand.ExecuteNonQuery()

                    End Using

                End If

#Region "Gettign all the columns in usage monthly data table again"

                ' The list is reused to hold the visitor table's columns as they are after the
                ' drops and adds above.
                alteredListOfUsageMonthlyUrl.Clear()

                Dim strQueryUsageMonthlyColUrl As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                strQueryUsageMonthlyColUrl += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                strQueryUsageMonthlyColUrl += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                strQueryUsageMonthlyColUrl += "WHERE c.object_id = OBJECT_ID('SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName & "')"
                Using commandUsageMonthlyUrl As New SqlClient.SqlCommand(strQueryUsageMonthlyColUrl, globalConnection)
                    Using drUsageMonthlyUrl As SqlClient.SqlDataReader = commandUsageMonthlyUrl.ExecuteReader()
                        While drUsageMonthlyUrl.Read

                            alteredListOfUsageMonthlyUrl.Add(drUsageMonthlyUrl.GetString(0))

                        End While
                    End Using
                End Using
                ' The four key columns are removed, leaving Total Hits and each summed hit column
                ' as the list passed on.
                alteredListOfUsageMonthlyUrl.Remove("Web URL")
                alteredListOfUsageMonthlyUrl.Remove("Web Title")
                alteredListOfUsageMonthlyUrl.Remove("UserName")
                alteredListOfUsageMonthlyUrl.Remove("Last Accessed Date")

                PELMEDOR.CommonFunctions.UpdateTableNullValuesToZero(globalConnection, alteredListOfUsageMonthlyUrl, "SiteVisitorsMonthlyUsage" & PELMEDOR.Common.TaskTableName)
#End Region

            End Using
        Catch ex As Exception
            ' The log line includes the passed web's URL, whichever scope was running.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB()", ex.Message & vbTab & safewebName.Url)
        Finally
            ' Disposal sits in Finally so the passed web is released even when an exception
            ' escapes the inner handlers.
            safewebName.Dispose()
        End Try
    End Sub


#End Region

End Class
