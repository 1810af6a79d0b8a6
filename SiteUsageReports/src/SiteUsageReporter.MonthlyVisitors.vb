' Builds the monthly site-visitor summary table from monthly page-hit data for the web, webs or
' site collection chosen by _reportScope. The first pass calls WritePageHitsForWeb for each target
' web. The visitors table's columns are then reshaped to match the page-hits table. A second pass
' copies per-user sums of the page-hit rows for each target path into the visitors table and
' deletes the rows it copied. Finally, nulls in the counter columns are set to zero. Both passes
' and the schema work share one connection. Extra connections are opened only while a reader is
' still open.
Imports Pelvera.Office.Application.Logging
Imports System.Web
Imports Microsoft.SharePoint
Imports System.Text
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Builds the summary for the scope in _reportScope: 1 uses the URLs in the ListOfURL table, 2
    ''' uses Common.ListOfUrlToCalculateData, and 3 uses o alone. The method disposes o in its
    ''' Finally block, so the caller must not use o after this call. Failures are logged and not
    ''' rethrown: a failing URL is skipped, a failing scope block moves on to the next step, and any
    ''' other failure ends the method.
    ''' </summary>
    Private Sub WriteMonthlySiteVisitorsInfo(ByVal o As SPWeb)
        Try
            Try
                ' Reports progress 0 for the current site URL before any work starts.
                UpdateProgressStatus2("Working on '" + _siteUrl + "'", 0)
                Using cn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    ' Captured once here and read again by the scope 3 summary block.
                    Dim ServerRelativeUrl As String = o.ServerRelativeUrl
                    '----- for site collection-----
                    If _reportScope = 1 Then
                        ' First pass, scope 1: collects page hits for every web listed in
                        ' ListOfURL, but only when the raw usage table has at least one URL.
                        Try
                            ' A second connection, separate from cn.
                            Using cn1 As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                Dim urlCount As Integer
                                Using cmd0 As New SqlClient.SqlCommand("select count([URL]) from UsagePageHitsTable" & Common.TaskTableName & "", cn1)
                                    urlCount = CInt(cmd0.ExecuteScalar())
                                End Using
                                If urlCount > 0 Then
                                    ' Column 2 (AbsoluteUrl) is the only one read. The descending
                                    ' ID order fixes the order in which the webs are processed.
                                    Using getlistofsiteurls As New SqlClient.SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", cn1)
                                        Using rdrListOfUrls As SqlDataReader = getlistofsiteurls.ExecuteReader()
                                            While rdrListOfUrls.Read()
                                                Dim StrWebName As String = String.Empty
                                                Try
                                                    ' Cancellation is checked once per URL, before that
                                                    ' web is opened, so a web already in progress always
                                                    ' finishes.
                                                    If NeedToCancelReportDataCollection2() Then
                                                        'exit if user clicked on cancel in the progress bar
                                                        Exit While
                                                    End If

                                                    StrWebName = rdrListOfUrls.GetString(2)
                                                    ' Opening the site from the absolute URL and calling
                                                    ' OpenWeb with no arguments gives the web at that
                                                    ' URL. Both objects are disposed before the next
                                                    ' row.
                                                    Using s1 As New SPSite(StrWebName)
                                                        Using o1 As SPWeb = s1.OpenWeb
                                                            WritePageHitsForWeb(o1)
                                                        End Using
                                                    End Using
                                                Catch ex As Exception
                                                    ' Logs the failing URL and carries on with the next
                                                    ' row, so one bad web does not stop the rest.
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Processing usage page hits for every web", StrWebName, ex.Message)
                                                End Try
                                            End While
                                        End Using
                                    End Using
                                End If
                            End Using

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 1", ex.Message)
                        End Try

                    End If
                    'end If Checkbox for sitecollection

                    If _reportScope = 2 Then
                        Try
                            ' The list lives in Common, so reversing it changes shared state. The
                            ' scope 2 summary pass further down makes the same call on the same
                            ' list.
                            Common.ListOfUrlToCalculateData.Reverse()        'reversing the list
                            For Each WebAppUrl As String In Common.ListOfUrlToCalculateData
                                Try
                                    If NeedToCancelReportDataCollection2() Then
                                        'exit if user clicked on cancel in the progress bar
                                        Exit For
                                    End If
                                    ' Each entry must be a URL that SPSite can open. An entry that
                                    ' cannot be opened throws, is logged below, and is skipped.
                                    Using s1 As New SPSite(WebAppUrl)
                                        Using o1 As SPWeb = s1.OpenWeb
                                            WritePageHitsForWeb(o1)
                                        End Using
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2 loop", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2", ex.Message)
                        End Try
                    End If

                    If _reportScope = 3 Then
                        ' Scope 3 collects hits for the passed web only.
                        WritePageHitsForWeb(o)
                    End If

                    ' Names of the page-hits table's columns, read from SQL Server's catalog
                    ' views.
                    Dim WebUsageHitsColumns As New List(Of String)

                    Dim GetWebUsageHitsColumns As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                    GetWebUsageHitsColumns &= "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                    GetWebUsageHitsColumns &= "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                    GetWebUsageHitsColumns &= "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"
                    Using cmdgetwebhitstablecols As New SqlClient.SqlCommand(GetWebUsageHitsColumns, cn)
                        Using rdrgetwebhitstablecols As SqlDataReader = cmdgetwebhitstablecols.ExecuteReader()
                            While rdrgetwebhitstablecols.Read()
                                WebUsageHitsColumns.Add(rdrgetwebhitstablecols.GetString(0))
                            End While
                        End Using
                    End Using
                    ' The visitors table has no per-page column, so Page URL is left out. Without
                    ' this it would be added to the visitors table and summed below.
                    WebUsageHitsColumns.Remove("Page URL")

                    ' WebVisitorsColumns holds the visitors table's current columns.
                    ' WebVisitorsCopy ends up holding only those that also exist in the page-hits
                    ' table.
                    Dim WebVisitorsColumns As New List(Of String)
                    Dim WebVisitorsCopy As List(Of String)

                    Dim GetWebVisitorColumns As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                    GetWebVisitorColumns &= "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                    GetWebVisitorColumns &= "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                    GetWebVisitorColumns &= "WHERE c.object_id = OBJECT_ID('SiteVisitorsMonthlyUsage" & Common.TaskTableName & "')"
                    Using cmdgetwebvisitorstablecols As New SqlClient.SqlCommand(GetWebVisitorColumns, cn)
                        Using rdrgetwebvisitorstablecols As SqlDataReader = cmdgetwebvisitorstablecols.ExecuteReader()
                            While rdrgetwebvisitorstablecols.Read()
                                WebVisitorsColumns.Add(rdrgetwebvisitorstablecols.GetString(0))
                            End While
                        End Using
                    End Using

                    ' A separate copy is needed because the loop below removes items. Removing
                    ' them from the list being enumerated would throw an
                    ' InvalidOperationException.
                    WebVisitorsCopy = New List(Of String)(WebVisitorsColumns)

                    Dim ColumnsThatDonotExistInWebUsageHitsTable As New List(Of String)

                    ' Example: visitors has [Web URL, Web Title, UserName, Last Accessed Date,
                    ' Total Hits, C1, C2] and hits has [Web URL, Web Title, UserName, Last
                    ' Accessed Date, Total Hits, C2, C3]. C1 is dropped here and C3 is added in
                    ' the loop further down.
                    For Each ColName As String In WebVisitorsColumns
                        If Not WebUsageHitsColumns.Contains(ColName) Then
                            WebVisitorsCopy.Remove(ColName)
                            ColumnsThatDonotExistInWebUsageHitsTable.Add(ColName)
                        End If
                    Next

                    ' A column with a default constraint cannot be dropped until that constraint
                    ' is removed, so any such constraints are found and dropped first.
                    If ColumnsThatDonotExistInWebUsageHitsTable.Count > 0 Then

                        For Each ColumnsThatDonotExistInWebUsageHitsCol As String In ColumnsThatDonotExistInWebUsageHitsTable
                            Dim GetDefaultContraints As String = String.Empty

                            GetDefaultContraints = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                            GetDefaultContraints &= " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                            GetDefaultContraints &= " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                            GetDefaultContraints &= " where c.Name = @ColumnName and t.name = @TableName"

                            Using getdefaultcontraintscmd As New SqlClient.SqlCommand(GetDefaultContraints, cn)
                                ' Column and table names are passed as parameters because here
                                ' they are compared as values, not used as identifiers.
                                getdefaultcontraintscmd.Parameters.AddWithValue("@ColumnName", ColumnsThatDonotExistInWebUsageHitsCol)
                                getdefaultcontraintscmd.Parameters.AddWithValue("@TableName", "SiteVisitorsMonthlyUsage" & Common.TaskTableName)
                                Using getdefaultcontraintsrdr As SqlDataReader = getdefaultcontraintscmd.ExecuteReader()
                                    If getdefaultcontraintsrdr.HasRows = True Then
                                        While getdefaultcontraintsrdr.Read()
                                            ' The reader on cn is still open at this point, so the
                                            ' ALTER runs on a new connection.
                                            Using cn1 As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                                ' The constraint name is put in brackets, and any ]
                                                ' in it is doubled so the name cannot close the
                                                ' bracket early.
                                                Using cmd0 As New SqlClient.SqlCommand("ALTER TABLE [SiteVisitorsMonthlyUsage" & Common.TaskTableName & "] DROP CONSTRAINT [" & getdefaultcontraintsrdr.GetString(0).Replace("]", "]]") & "]  ", cn1)
                                                    cmd0.ExecuteNonQuery()
                                                End Using
                                            End Using
                                        End While
                                    End If
                                End Using
                            End Using

                            ' Runs on cn because the constraint reader has already been closed.
                            Using cmd As New SqlClient.SqlCommand("Alter table SiteVisitorsMonthlyUsage" & Common.TaskTableName & " drop column  [" & ColumnsThatDonotExistInWebUsageHitsCol.Replace("]", "]]") & "]  ", cn)
                                cmd.ExecuteNonQuery()
                            End Using


                        Next
                    End If


                    'WebUSageHitsTable can have number of columns i.e if weebhit table has more columnsn than web
                    'visitors table
                    '      Adding those columns    

                    For Each ColNane As String In WebUsageHitsColumns
                        ' Compared against WebVisitorsCopy, which no longer holds the columns just
                        ' dropped.
                        If Not WebVisitorsCopy.Contains(ColNane) Then
                            WebVisitorsColumns.Add(ColNane)
                            ' Adds a nullable integer column with default 0. SQL Server fills
                            ' existing rows with NULL, and the null-to-zero step at the end of the
                            ' method corrects them.
                            Dim cmd As New SqlClient.SqlCommand("Alter table SiteVisitorsMonthlyUsage" & Common.TaskTableName & " add  [" & ColNane.Replace("]", "]]") & "] integer default 0 null ", cn)
                            cmd.ExecuteNonQuery()
                        End If
                    Next


                    ' Builds the SUM list for every page-hit column after the first five. The
                    ' select below supplies those five itself (Web URL, Web Title, UserName, the
                    ' MAX of Last Accessed Date and the SUM of Total Hits), so this relies on the
                    ' catalog returning them first.
                    Dim SumCol As String = String.Empty

                    ' Example: with seven columns, indexes 5 and 6 give "sum([C2]) as
                    ' [C2],sum([C3]) as [C3]," and the trailing comma is cut below.
                    For ColumnCount As Integer = 5 To WebUsageHitsColumns.Count - 1
                        SumCol = SumCol & "sum([" & WebUsageHitsColumns(ColumnCount).Replace("]", "]]") & "]) as [" & WebUsageHitsColumns(ColumnCount).Replace("]", "]]") & "],"
                    Next
                    ' With five columns or fewer, SumCol is empty and LastIndexOf returns -1.
                    ' Remove then throws, and the outer handler logs the error and ends the
                    ' method.
                    SumCol = SumCol.Remove(SumCol.LastIndexOf(","))



                    ' Second pass, scope 1: for each listed web, copies per-user totals of its
                    ' page-hit rows into the visitors table and then deletes those rows.
                    If _reportScope = 1 Then
                        Try
                            Using cn1 As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                Dim urlCount As Integer
                                ' Gated on the monthly page-hits table, not the raw usage table
                                ' used in the first pass.
                                Using cmd0 As New SqlClient.SqlCommand("select count([Web URL]) from PageHitsMonthlyUsage" & Common.TaskTableName & "", cn1)
                                    urlCount = CInt(cmd0.ExecuteScalar())
                                End Using
                                If urlCount > 0 Then
                                    Using getlistofsiteurls As New SqlClient.SqlCommand("select distinct AbsoluteUrl,id from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", cn1)
                                        Using rdrListOfUrls As SqlDataReader = getlistofsiteurls.ExecuteReader()
                                            While rdrListOfUrls.Read()
                                                Dim StrWebName As String = String.Empty
                                                Dim AbsPath As String = String.Empty
                                                Try
                                                    StrWebName = rdrListOfUrls.GetString(0)
                                                    Dim webappurl As New Uri(StrWebName)
                                                    AbsPath = webappurl.AbsolutePath

                                                    ' A % or _ inside the path matches only itself.
                                                    Using cmd As New SqlClient.SqlCommand("insert into SiteVisitorsMonthlyUsage" & Common.TaskTableName & "   select [Web URL],[Web Title],[UserName], MAX([Last Accessed Date]) as [Last Accessed Date],SUM([Total Hits]) as [Total Hits]," & SumCol & " FROM [PageHitsMonthlyUsage" & Common.TaskTableName & "]   where ([Page URL] = @PageUrl or [Page URL] like @PageUrlBelow escape '\') group by [Web URL],[Web Title],[username]  ", cn)
                                                        cmd.Parameters.AddWithValue("@PageUrl", AbsPath.TrimEnd("/"c))
                                                        cmd.Parameters.AddWithValue("@PageUrlBelow", UrlsBelow(AbsPath))
                                                        cmd.ExecuteNonQuery()
                                                    End Using

                                                    ' Deleting the copied rows means a page-hit row is
                                                    ' summarised at most once. When a row matches more
                                                    ' than one listed URL, the URL processed first
                                                    ' claims it, so the processing order decides where
                                                    ' each row is counted.
                                                    Using cmd1 As New SqlClient.SqlCommand("Delete from PageHitsMonthlyUsage" & Common.TaskTableName & " where ([page url] = @PageUrl or [page url] like @PageUrlBelow escape '\') ", cn)
                                                        cmd1.Parameters.AddWithValue("@PageUrl", AbsPath.TrimEnd("/"c))
                                                        cmd1.Parameters.AddWithValue("@PageUrlBelow", UrlsBelow(AbsPath))
                                                        cmd1.ExecuteNonQuery()
                                                    End Using
                                                Catch ex As Exception
                                                    ' Logs the failing path and carries on with the next
                                                    ' URL.
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", AbsPath, ex.Message)
                                                End Try
                                            End While
                                        End Using
                                    End Using
                                End If
                            End Using

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 1", ex.Message)
                        End Try

                    End If
                    'end If Checkbox for sitecollection

                    If _reportScope = 2 Then
                        Try
                            ' Reverses the same shared list a second time in this method.
                            Common.ListOfUrlToCalculateData.Reverse()        'reversing the list
                            For Each WebAppUrl As String In Common.ListOfUrlToCalculateData
                                Try

                                    Dim webAppPath As String = String.Empty

                                    Dim webApplicationUrl As New Uri(WebAppUrl)

                                    ' Reduced to a server-relative path so it can be compared with
                                    ' Page URL, just as in the scope 1 block.
                                    webAppPath = webApplicationUrl.AbsolutePath

                                    Using cmd As New SqlClient.SqlCommand("insert into SiteVisitorsMonthlyUsage" & Common.TaskTableName & "   select [Web URL],[Web Title],[UserName], MAX([Last Accessed Date]) as [Last Accessed Date],SUM([Total Hits]) as [Total Hits]," & SumCol & " FROM [PageHitsMonthlyUsage" & Common.TaskTableName & "]   where ([Page URL] = @PageUrl or [Page URL] like @PageUrlBelow escape '\') group by [Web URL],[Web Title],[username]  ", cn)
                                        cmd.Parameters.AddWithValue("@PageUrl", webAppPath.TrimEnd("/"c))
                                        cmd.Parameters.AddWithValue("@PageUrlBelow", UrlsBelow(webAppPath))
                                        cmd.ExecuteNonQuery()
                                    End Using

                                    ' Deleting the copied rows keeps later URLs in the list from
                                    ' counting the same page-hit rows again.
                                    Using cmd1 As New SqlClient.SqlCommand("Delete from PageHitsMonthlyUsage" & Common.TaskTableName & " where ([page url] = @PageUrl or [page url] like @PageUrlBelow escape '\') ", cn)
                                        cmd1.Parameters.AddWithValue("@PageUrl", webAppPath.TrimEnd("/"c))
                                        cmd1.Parameters.AddWithValue("@PageUrlBelow", UrlsBelow(webAppPath))
                                        cmd1.ExecuteNonQuery()
                                    End Using

                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2 loop", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB", "Scope 2", ex.Message)
                        End Try
                    End If

                    If _reportScope = 3 Then


                        ' Reads the same value captured at the start of the method.
                        ServerRelativeUrl = o.ServerRelativeUrl


                        ' Scope 3 summarises only the passed web and the rows below its path,
                        ' using the same insert as the other scopes.
                        Using cmdsumcol As New SqlClient.SqlCommand("insert into SiteVisitorsMonthlyUsage" & Common.TaskTableName & "   select [Web URL],[Web Title],[UserName], MAX([Last Accessed Date]) as [Last Accessed Date],SUM([Total Hits]) as [Total Hits]," & SumCol & " FROM [PageHitsMonthlyUsage" & Common.TaskTableName & "]   where ([Page URL] = @PageUrl or [Page URL] like @PageUrlBelow escape '\') group by [Web URL],[Web Title],[username]  ", cn)
                            cmdsumcol.Parameters.AddWithValue("@PageUrl", ServerRelativeUrl.TrimEnd("/"c))
                            cmdsumcol.Parameters.AddWithValue("@PageUrlBelow", UrlsBelow(ServerRelativeUrl))
                            cmdsumcol.ExecuteNonQuery()
                        End Using

                        ' Deleting the rows keeps a later run over the same data from counting
                        ' them again.
                        Using cmd1 As New SqlClient.SqlCommand("Delete from PageHitsMonthlyUsage" & Common.TaskTableName & " where ([page url] = @PageUrl or [page url] like @PageUrlBelow escape '\') ", cn)
                            cmd1.Parameters.AddWithValue("@PageUrl", ServerRelativeUrl.TrimEnd("/"c))
                            cmd1.Parameters.AddWithValue("@PageUrlBelow", UrlsBelow(ServerRelativeUrl))
                            cmd1.ExecuteNonQuery()
                        End Using

                    End If


                    ' The list is cleared and reloaded because the schema changes above altered
                    ' the visitors table's columns.
                    WebVisitorsCopy.Clear()


                    Dim GetWebVisitorColumnsdefault As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                    GetWebVisitorColumnsdefault &= "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                    GetWebVisitorColumnsdefault &= "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                    GetWebVisitorColumnsdefault &= "WHERE c.object_id = OBJECT_ID('SiteVisitorsMonthlyUsage" & Common.TaskTableName & "')"
                    Using cmdgetwebvisitorstablecols As New SqlClient.SqlCommand(GetWebVisitorColumnsdefault, cn)
                        Using rdrgetwebvisitorstablecols As SqlDataReader = cmdgetwebvisitorstablecols.ExecuteReader()
                            While rdrgetwebvisitorstablecols.Read()
                                WebVisitorsCopy.Add(rdrgetwebvisitorstablecols.GetString(0))
                            End While
                        End Using
                    End Using

                    ' The four text and date columns are left out, so only Total Hits and the
                    ' counter columns are zeroed.
                    WebVisitorsCopy.Remove("Web URL")
                    WebVisitorsCopy.Remove("Web Title")
                    WebVisitorsCopy.Remove("UserName")
                    WebVisitorsCopy.Remove("Last Accessed Date")

                    ' Sets the NULLs left in columns added without values to zero in every row of
                    ' the visitors table.
                    CommonFunctions.UpdateTableNullValuesToZero(cn, WebVisitorsCopy, "SiteVisitorsMonthlyUsage" & Common.TaskTableName)


                End Using 'end of DB connection
            Catch ex As Exception
                ' o.Url is read here, before the Finally block disposes o. A tab separates it from
                ' the message.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteVisitorsInfoIntoDB()", ex.Message + Chr(9) + o.Url)
            End Try
        Finally
            ' Always runs, even after an error, so the caller's web is disposed on every path.
            o.Dispose()
        End Try

    End Sub

End Class
