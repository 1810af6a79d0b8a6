' Rolls page-hit rows up into per-web monthly summary rows for one report run. WriteMonthlySummary
' first calls WriteMonthlyPageHitsSummary on every web in scope. It then reshapes the summary
' table so its columns match the page table's hit columns. Next it inserts one summed row per web
' URL and title and deletes the page rows it has consumed, and finally turns NULL hit counts into
' zero. _reportScope picks where the webs come from: a URL table in the database, the shared
' Common.ListOfUrlToCalculateData list, or the single web passed in, and every table name carries
' the Common.TaskTableName suffix.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports System.Security.AccessControl
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Xml.Linq
Imports System.Linq
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports pelvera.Office.Application
Imports System.Data

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Selects the source of webs: 1 reads the ListOfURL table, 2 walks
    ''' Common.ListOfUrlToCalculateData, and 3 uses only the web passed to WriteMonthlySummary. Any
    ''' other value skips both per-web passes, but the column sync and the NULL-to-zero update still
    ''' run.
    ''' </summary>
    Private _reportScope As Integer
    ''' <summary>
    ''' Used here only in the progress log line.
    ''' </summary>
    Private _targetUrl As String
    ''' <summary>
    ''' Takes ownership of web: the Finally block disposes it on every path, so callers must not use
    ''' it afterwards. An error inside a per-URL loop is logged and the loop moves on, while an
    ''' error anywhere else is logged and ends the whole method.
    ''' </summary>
    Private Sub WriteMonthlySummary(ByVal web As SPWeb)
        Try
            WriteToLog("Working on '" & _targetUrl & "'", 0)
            ' Main connection for the schema reads, ALTERs, inserts and deletes. Each reader on it
            ' is closed before the next command runs, because a connection without multiple active
            ' result sets allows only one open reader.
            Using oConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                If Me._reportScope = 1 Then
                    Try
                        Using oConnectio As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                            Dim count As Integer
                            ' When the usage page-hits table is empty the collection pass is
                            ' skipped, but the roll-up below still runs over whatever the page
                            ' table already holds.
                            Using oCommand1 As New SqlCommand("select count([URL]) from UsagePageHitsTable" & Common.TaskTableName & "", oConnectio)
                                count = CInt(oCommand1.ExecuteScalar())
                            End Using
                            If count > 0 Then
                                Using oCommand As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", oConnectio)
                                    Using oDataReader As SqlDataReader = oCommand.ExecuteReader()
                                        While (oDataReader.Read())
                                            Dim url As String = String.Empty
                                            Try
                                                If CheckStop() Then Exit While
                                                ' Column 2 is AbsoluteUrl. Each web is opened and
                                                ' disposed per row, so a failing URL costs only that
                                                ' row.
                                                url = oDataReader.GetString(2)
                                                Using oSPSite As New SPSite(url), oSPWeb As SPWeb = oSPSite.OpenWeb()
                                                    WriteMonthlyPageHitsSummary(oSPWeb)
                                                End Using
                                            Catch ex As Exception
                                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", url, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                        End Using
                    Catch ex As Exception
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                ElseIf Me._reportScope = 2 Then
                    Try
                        ' Reverses the shared list in place, and the second scope-2 pass reverses
                        ' it again. For [A,B,C], collection visits C,B,A, the roll-up visits
                        ' A,B,C, and the list ends in its original order.
                        Common.ListOfUrlToCalculateData.Reverse()
                        For Each strUrl As String In Common.ListOfUrlToCalculateData
                            Try
                                If CheckStop() Then Exit For
                                Using oSPSite As New SPSite(strUrl), oSPWeb As SPWeb = oSPSite.OpenWeb()
                                    WriteMonthlyPageHitsSummary(oSPWeb)
                                End Using
                            Catch ex As Exception
                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf Me._reportScope = 3 Then
                    WriteMonthlyPageHitsSummary(web)
                End If
                ' The column sets of both monthly tables are read from sys.columns so the summary
                ' table can be reshaped to mirror the page table's hit columns.
                Dim UsagePageHitsMonthlyColNames As New List(Of String)

                Dim collist As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                collist = collist & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                collist = collist & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                collist = collist & "WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"
                Using CMD111 As New SqlCommand(collist, oConnection)
                    Using DR111 As SqlDataReader = CMD111.ExecuteReader
                        While DR111.Read
                            UsagePageHitsMonthlyColNames.Add(DR111.GetString(0))
                        End While
                    End Using

                End Using

                Dim SiteHitsSummaryMonthlyUsageColNames As New List(Of String)

                Dim collist111 As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                collist111 = collist111 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                collist111 = collist111 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                collist111 = collist111 & "WHERE c.object_id = OBJECT_ID('SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & "')"
                Using CMD111112 As New SqlCommand(collist111, oConnection)
                    Using DR111111 As SqlDataReader = CMD111112.ExecuteReader

                        While DR111111.Read
                            SiteHitsSummaryMonthlyUsageColNames.Add(DR111111.GetString(0))
                        End While
                    End Using
                End Using

                ' These two page-level columns have no counterpart in the summary, so they must
                ' neither be added to it nor count as a reason to keep a summary column.
                UsagePageHitsMonthlyColNames.Remove("Page URL")
                UsagePageHitsMonthlyColNames.Remove("Last Accessed Date")
                Dim AllColumns As New List(Of String)(SiteHitsSummaryMonthlyUsageColNames)

                Dim oAllcols As New List(Of String)

                ' Any summary column absent from the page table is scheduled for dropping; Web
                ' URL, Web Title and Total Hits survive only because the page table has them too.
                ' Example: if the summary has Web URL, Web Title, Total Hits and Mobile and the
                ' page table lacks Mobile, then Mobile moves into oAllcols and leaves AllColumns.
                For Each strnodecol As String In SiteHitsSummaryMonthlyUsageColNames

                    If Not UsagePageHitsMonthlyColNames.Contains(strnodecol) Then
                        AllColumns.Remove(strnodecol)
                        oAllcols.Add(strnodecol)
                    End If

                Next

                If oAllcols.Count > 0 Then
                    For Each strdelcol As String In oAllcols
                        Dim constarintcoll As String = String.Empty
                        constarintcoll = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        constarintcoll = constarintcoll & " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        constarintcoll = constarintcoll & " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        constarintcoll = constarintcoll & " where c.Name = @ColumnName and t.name = @TableName"

                        ' SQL Server refuses to drop a column that still has a default constraint,
                        ' so that column's defaults are looked up and dropped first.
                        Using CMD1 As New SqlCommand(constarintcoll, oConnection)
                            CMD1.Parameters.AddWithValue("@ColumnName", strdelcol)
                            CMD1.Parameters.AddWithValue("@TableName", "SiteHitsSummaryMonthlyUsage" & Common.TaskTableName)
                            Using DR As SqlDataReader = CMD1.ExecuteReader
                                If DR.HasRows Then
                                    While DR.Read
                                        ' A fresh connection runs each DROP CONSTRAINT because the
                                        ' reader DR still holds oConnection busy.
                                        Using oconnection110 As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                            Using oCMD110 As New SqlCommand("ALTER TABLE [SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & "] DROP CONSTRAINT [" & DR.GetString(0).Replace("]", "]]") & "]  ", oconnection110)
                                                oCMD110.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        ' Runs on oConnection only after DR has closed; the column name is
                        ' bracket-quoted with any ] doubled.
                        Using oCMD110 As New SqlCommand("Alter table SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & " drop column  [" & strdelcol.Replace("]", "]]") & "]  ", oConnection)
                            oCMD110.ExecuteNonQuery()
                        End Using
                    Next
                End If


                For Each strnodecol As String In UsagePageHitsMonthlyColNames
                    If Not AllColumns.Contains(strnodecol) Then
                        AllColumns.Add(strnodecol)
                        ' New hit columns are nullable with default 0. On SQL Server, existing
                        ' rows get NULL rather than the default, which the
                        ' UpdateTableNullValuesToZero call at the end turns into zero.
                        Using CM112 As New SqlCommand("Alter table SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & " add  [" & strnodecol.Replace("]", "]]") & "] integer default 0 null ", oConnection)
                            CM112.ExecuteNonQuery()
                        End Using

                    End If
                Next

                ' Builds the extra SUM terms of the INSERT ... SELECT below. That statement has no
                ' column list, so it fills the summary table by position.
                Dim addcolumns As String = String.Empty

                ' The first three positions are skipped because the SELECT already lists [Web
                ' URL], [Web Title] and SUM([Total Hits]); this relies on AllColumns starting with
                ' those three in that order. Example: Web URL, Web Title, Total Hits, Mobile,
                ' Desktop gives ",sum([Mobile]) as [Mobile],sum([Desktop]) as [Desktop]".
                If AllColumns.Count > 3 Then
                    For i As Integer = 3 To AllColumns.Count - 1
                        addcolumns = addcolumns & ",sum([" & AllColumns(i) & "]) as [" & AllColumns(i) & "]"
                    Next
                End If
                If Me._reportScope = 1 Then
                    Try
                        Using oConnectio As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                            ' Unlike the collection pass, this reads the URL list whatever the
                            ' page-hits count and without CheckStop.
                            Using oCommand As New SqlCommand("select distinct  AbsoluteUrl,id from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", oConnectio)
                                Using oDataReader As SqlDataReader = oCommand.ExecuteReader()
                                    While (oDataReader.Read())
                                        Dim url As String = String.Empty
                                        Dim Pageurl As String = String.Empty
                                        Try
                                            url = oDataReader.GetString(0)
                                            Dim uri As New Uri(url)
                                            Pageurl = uri.AbsolutePath

                                            Using CMD111 As New SqlCommand("insert into SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & " select [Web URL],[Web Title],SUM([Total Hits]) as [Total Hits]" & addcolumns & " from PageHitsMonthlyUsage" & Common.TaskTableName & " where [page url] like @PageUrl + '%'  group by [Web URL],[Web Title]", oConnection)
                                                CMD111.Parameters.AddWithValue("@PageUrl", Pageurl)
                                                CMD111.ExecuteNonQuery()
                                            End Using


                                            ' Deleting the consumed page rows right after
                                            ' inserting them keeps each page row in only one
                                            ' summary row. If /sites/a/sub is read before
                                            ' /sites/a, its pages are summed once under the subweb
                                            ' and are already gone when /sites/a is processed.
                                            Using CMD111 As New SqlCommand("Delete from PageHitsMonthlyUsage" & Common.TaskTableName & " where [page url] like @PageUrl + '%' ", oConnection)
                                                CMD111.Parameters.AddWithValue("@PageUrl", Pageurl)
                                                CMD111.ExecuteNonQuery()
                                            End Using

                                        Catch ex As Exception
                                            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", Pageurl, ex.Message)
                                        End Try
                                    End While
                                End Using
                            End Using
                        End Using
                    Catch ex As Exception
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                ElseIf Me._reportScope = 2 Then
                    Try
                        ' Second in-place reversal, which restores the list order changed by the
                        ' first scope-2 pass.
                        Common.ListOfUrlToCalculateData.Reverse()
                        For Each strUrl As String In Common.ListOfUrlToCalculateData

                            Try
                                Dim uri As New Uri(strUrl)
                                Dim Pageurl As String = uri.AbsolutePath

                                Using CMD111 As New SqlCommand("insert into SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & " select [Web URL],[Web Title],SUM([Total Hits]) as [Total Hits]" & addcolumns & " from PageHitsMonthlyUsage" & Common.TaskTableName & " where [page url] like @PageUrl + '%'  group by [Web URL],[Web Title]", oConnection)
                                    CMD111.Parameters.AddWithValue("@PageUrl", Pageurl)
                                    CMD111.ExecuteNonQuery()
                                End Using

                                Using CMD111 As New SqlCommand("Delete from PageHitsMonthlyUsage" & Common.TaskTableName & " where [page url] like @PageUrl + '%' ", oConnection)
                                    CMD111.Parameters.AddWithValue("@PageUrl", Pageurl)
                                    CMD111.ExecuteNonQuery()
                                End Using

                            Catch ex As Exception
                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf Me._reportScope = 3 Then
                    ' ServerRelativeUrl is already a path, so no Uri parsing is needed here.
                    Dim Pageurl As String = web.ServerRelativeUrl
                    Using CMD111 As New SqlCommand("insert into SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & " select [Web URL],[Web Title],SUM([Total Hits]) as [Total Hits]" & addcolumns & " from PageHitsMonthlyUsage" & Common.TaskTableName & " where [page url] like @PageUrl + '%'  group by [Web URL],[Web Title]", oConnection)
                        CMD111.Parameters.AddWithValue("@PageUrl", Pageurl)
                        CMD111.ExecuteNonQuery()
                    End Using

                    Using CMD111 As New SqlCommand("Delete from PageHitsMonthlyUsage" & Common.TaskTableName & " where [page url] like @PageUrl + '%' ", oConnection)
                        CMD111.Parameters.AddWithValue("@PageUrl", Pageurl)
                        CMD111.ExecuteNonQuery()
                    End Using
                End If

                ' The summary columns are read again because the ALTERs above changed them.
                AllColumns.Clear()

                Dim collist22 As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                collist22 = collist22 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                collist22 = collist22 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                collist22 = collist22 & "WHERE c.object_id = OBJECT_ID('SiteHitsSummaryMonthlyUsage" & Common.TaskTableName & "')"
                Using CMD111111 As New SqlCommand(collist22, oConnection)
                    Using DR111111 As SqlDataReader = CMD111111.ExecuteReader
                        While DR111111.Read
                            AllColumns.Add(DR111111.GetString(0))
                        End While
                    End Using
                End Using

                ' Leaves only the numeric hit columns, whose NULLs are then set to zero.
                AllColumns.Remove("Web URL")
                AllColumns.Remove("Web Title")
                CommonFunctions.UpdateTableNullValuesToZero(oConnection, AllColumns, "SiteHitsSummaryMonthlyUsage" & Common.TaskTableName)

            End Using
        Catch ex As Exception
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlySiteHitsSummaryInfoIntoDB()", ex.Message & vbTab & web.Url)
        Finally
            web.Dispose()
        End Try
    End Sub
End Class
