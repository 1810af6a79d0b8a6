' Moves per-list usage hits for one report task out of the task's general hits table into a
' separate list-hits table, and declares the change-log scope kinds and a per-web callback type.
' WriteListHitsInitialIntoDB first creates the list-hits table if it is missing. It then walks the
' task's table of list URLs and, for each URL, either copies its hit rows over and deletes them or
' only deletes them. Both tables and the URL table are named by suffixing Common.TaskTableName, so
' each task works on its own set.
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter
#Region "Custom Site Report Starts Here"
    Private Sub WriteListHitsInitialIntoDB(ByVal web As SPWeb, ByVal contentDBs As List(Of String))
        Try
            Using sqlCon As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                ' The table is created only when absent, so an existing table keeps its rows and
                ' further inserts append to them.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(sqlCon, "UsageListHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName, "") = False Then
                    ' The monthly report gets four columns and every other report gets seven; the
                    ' later "select *" insert needs UsageHitsTable to have the same column count
                    ' and order as whichever layout exists.
                    If Pelvera.PELMEDOR.Common.GReportName = "List Hits - Monthly Usage" Then
                        Using sqlCmd As New SqlCommand("Create Table UsageListHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " ( [URL] varchar(max),[UserName] varchar(max),[RecentDate] datetime,[RecentDayHits] integer)", sqlCon)
                            sqlCmd.ExecuteNonQuery()
                        End Using
                    Else
                        Using sqlCmd As New SqlCommand("Create Table UsageListHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " ( [URL] varchar(max),[UserName] varchar(max),[TotalHits] integer,[RecentDate] datetime,[RecentDayHits] integer,[Last31DayHits] integer" & ", [GetMethodCount] " + "integer)", sqlCon)
                            sqlCmd.ExecuteNonQuery()
                        End Using
                    End If
                End If
                ' A second connection carries the reader, because sqlCon must stay free to run the
                ' insert and delete commands while the reader is still open.
                Using urlCon As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                    ' DISTINCT applies to the URL and ID pair, so a URL stored under two IDs is
                    ' read twice; on the second pass its rows are already gone and nothing moves.
                    Using sqlCmd1 As New SqlCommand("select DISTINCT AbsoluteUrl, ID from [ListOfURL" & Pelvera.PELMEDOR.Common.TaskTableName & "]  order by ID desc", urlCon)
                        Dim allList As Boolean = True
                        ' A single "All" entry selects every list; otherwise a list is selected
                        ' only if its full absolute URL is in contentDBs exactly.
                        If (contentDBs.Count = 1 AndAlso contentDBs(0) = "All") Then
                            allList = True
                        Else
                            allList = False
                        End If
                        Using dr As SqlDataReader = sqlCmd1.ExecuteReader()
                            Dim url As String = String.Empty
                            Dim actualURL As String = String.Empty
                            While dr.Read()
                                Try
                                    url = dr.GetString(0)
                                    ' A relative or malformed URL throws here, which only skips
                                    ' that row.
                                    Dim listUri As New Uri(url)
                                    actualURL = listUri.AbsolutePath
                                    ' The pattern is the decoded path and "/", so a URL with path
                                    ' /sites/a/My%20Docs matches rows under "/sites/a/My Docs/",
                                    ' not those of a sibling web such as "/sites/a/My Docs2".
                                    actualURL = HttpUtility.UrlDecode(actualURL)
                                    If allList OrElse contentDBs.Contains(url) Then
                                        ' The insert must run before the delete, or the rows would
                                        ' be lost. Nested paths overlap, so rows under
                                        ' "/sites/a/%" also match a child list; the URL read first
                                        ' (highest ID) claims them and later matches find nothing.
                                        Using insertCmd As New SqlCommand("Insert into UsageListHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " select * from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where [URL] like @UrlPattern", sqlCon)
                                            insertCmd.Parameters.AddWithValue("@UrlPattern", actualURL.TrimEnd("/"c) & "/%")
                                            insertCmd.ExecuteNonQuery()
                                        End Using
                                        Using sqlCmd As New SqlCommand("delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where [URL] like @UrlPattern", sqlCon)
                                            sqlCmd.Parameters.AddWithValue("@UrlPattern", actualURL.TrimEnd("/"c) & "/%")
                                            sqlCmd.ExecuteNonQuery()
                                        End Using
                                    Else
                                        ' Rows of unselected lists are dropped so they never reach
                                        ' the list report.
                                        Using sqlCmd As New SqlCommand("delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where [URL] like @UrlPattern", sqlCon)
                                            sqlCmd.Parameters.AddWithValue("@UrlPattern", actualURL.TrimEnd("/"c) & "/%")
                                            sqlCmd.ExecuteNonQuery()
                                        End Using
                                    End If
                                Catch ex As Exception
                                    ' A failing row is logged with its URL and decoded path, and
                                    ' the loop goes on.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsInitialIntoDB()", "Filtering unwanted entries", allList, url, actualURL, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Failures outside the row loop, such as opening a connection or creating the table,
            ' end the whole method after logging.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsInitialIntoDB()", ex.Message + ControlChars.Tab + web.Url)
        End Try
    End Sub

#End Region

#Region "Site Permissions Report"
    ''' <summary>
    ''' The change-log report kinds. The files name one kind several ways: the report switch passes
    ''' Modified, Deleted and Activity to RunReport, which tests RestoreLogReport,
    ''' SharePointEventsReport and WorkFlowInformationReport; WriteChangeRows tests ModifiedItems and
    ''' DeletedItems, and the change query Update and Delete. Restore is the content-database
    ''' query of restored items only.
    ''' </summary>
    Public Enum ReportScope
        None
        WebApplication
        Site
        List
        Modified
        Deleted
        Activity
        Restore
        ''' <summary>
        ''' Alias members share values, so ModifiedItems, Update and RestoreLogReport all equal
        ''' Modified (4) and compare equal. Turning such a value back into a name may give any of
        ''' them.
        ''' </summary>
        ModifiedItems = Modified
        DeletedItems = Deleted
        Update = Modified
        Delete = Deleted
        RestoreLogReport = Modified
        SharePointEventsReport = Deleted
        WorkFlowInformationReport = Activity
    End Enum
    Public Delegate Sub ReportCallback(ByVal web As SPWeb)
#End Region

End Class
