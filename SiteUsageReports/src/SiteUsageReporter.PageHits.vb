' Moves page and site hit counts for a SharePoint usage report into per-task SQL tables, choosing
' the webs to cover by _reportScope: 1 takes every URL in the task's ListOfURL table, 2 a web and
' its subwebs, 3 a single web. CollectHitsByScope fills the shared Common.ListOfUrlToCalculateData
' list, which WritePageHitsToDatabase walks for scope 2. The two Move methods take a URL list in
' the same shape, where a single "All" entry turns off their URL filter. For each URL, newest ID
' first, they copy the hit rows under its path into a usage table and then delete those rows from
' the source table, using the LIKE pattern built by UrlsBelow. NeedToCancelReportDataCollection2
' is polled between webs so a cancelled run stops early.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports System.Web

Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.Office

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "PageHitsCategory"
    ''' <summary>
    ''' Chooses the hit source: when Common.IISLogBasedUsageReport is set, each web in scope goes
    ''' through WritePageHitsFromIisLog; otherwise the whole root web goes to
    ''' WritePageHitsFromUsageData. A _reportScope other than 1, 2 or 3 writes nothing on the
    ''' IIS-log path.
    ''' </summary>
    Private Sub WritePageHitsToDatabase(ByVal rootSite As SPWeb)
        Try
            If Common.IISLogBasedUsageReport Then
                If _reportScope = 1 Then
                    'Based on the scope we are looping through webs
                    Try
                        Using connection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                            ' Scope 1 only proceeds when the task's page-hits table already holds
                            ' rows; a count of zero skips every web.
                            Dim SQLCheckTotalHitsTableForRecord As String = "select count(*) from UsagePageHitsTable" & Common.TaskTableName & ""
                            Dim intTotalHitsTableCount As Integer
                            Using cmdCheckTotalHitsTableForRecord As New SqlCommand(SQLCheckTotalHitsTableForRecord, connection)
                                intTotalHitsTableCount = CInt(cmdCheckTotalHitsTableForRecord.ExecuteScalar())
                            End Using
                            If intTotalHitsTableCount > 0 Then
                                ' Webs are visited highest ID first, and column 2 of this result
                                ' is the AbsoluteUrl used to open each one.
                                Using cmdGetWebInfo As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", connection)
                                    Using dr As SqlDataReader = cmdGetWebInfo.ExecuteReader()
                                        While dr.Read()
                                            Dim webserverurl As String = String.Empty
                                            Try
                                                ' Cancellation is checked before each web; Exit Sub
                                                ' leaves through the Using blocks, so the reader,
                                                ' command and connection are still disposed.
                                                If NeedToCancelReportDataCollection2() Then
                                                    Exit Sub
                                                End If
                                                webserverurl = dr.GetString(2)
                                                ' Each web is opened from its URL and disposed right
                                                ' after its hits are written, so only one web is
                                                ' held open at a time.
                                                Using siteCollection As New SPSite(webserverurl), objtempSPWeb = siteCollection.OpenWeb
                                                    WritePageHitsFromIisLog(objtempSPWeb)
                                                End Using

                                            Catch ex As Exception
                                                ' A failure on one web is logged with its URL and
                                                ' the loop goes on to the next row.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Processing usage page hits for every web", webserverurl, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If

                        End Using
                    Catch ex1 As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 1", ex1.Message)
                    End Try
                Else
                    If _reportScope = 2 Then
                        Try
                            ' Reverse works in place on the shared list, so any later reader of
                            ' Common.ListOfUrlToCalculateData sees this order. CollectHitsByScope
                            ' adds the starting web first, so after reversing it is processed
                            ' last, after all its subwebs.
                            Common.ListOfUrlToCalculateData.Reverse()
                            For Each url As String In Common.ListOfUrlToCalculateData
                                Try
                                    ''IMPORT CANCEL NEEDS TO WORK ACROSS WEB UNDER WEBCOLLECTION
                                    If NeedToCancelReportDataCollection2() Then
                                        Exit Sub
                                    End If
                                    Using siteCollection As New SPSite(url), objtempSPWeb = siteCollection.OpenWeb
                                        WritePageHitsFromIisLog(objtempSPWeb)
                                    End Using
                                Catch ex3 As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2 loop", ex3.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2", ex.Message)
                        End Try
                    Else
                        If _reportScope = 3 Then
                            ' Scope 3 works on the web that was passed in, without opening a new
                            ' SPSite, so disposing it stays with the caller.
                            WritePageHitsFromIisLog(rootSite)
                        End If
                    End If
                End If
            Else
                WritePageHitsFromUsageData(rootSite)
            End If
        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB()", ex.Message & vbTab & rootSite.Url)
        End Try
    End Sub
    Public Sub CollectHitsByScope(ByVal objSPweb As SPWeb)
        Try
            ' The shared list is emptied on every call, so a scope value other than 1, 2 or 3
            ' leaves it empty and results from an earlier run never carry over.
            Common.ListOfUrlToCalculateData.Clear()
            If _reportScope = 3 Then
                Try
                    Common.ListOfUrlToCalculateData.Add(objSPweb.Url)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message & vbTab & "Scope 3")
                End Try
            ElseIf _reportScope = 2 Then
                Try
                    Common.ListOfUrlToCalculateData.Add(objSPweb.Url)
                    ' For scope 2 the list holds the starting web followed by its descendants in
                    ' depth-first order, each parent before its children.
                    CollectSubWebUrls(objSPweb)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message & vbTab & "Scope 2")
                End Try
            ElseIf _reportScope = 1 Then
                Try
                    ' Scope 1 stores the marker "All" instead of URLs; the Move methods treat a
                    ' list holding only this entry as covering every URL.
                    Common.ListOfUrlToCalculateData.Add("All")
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, "Scope 1")
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, objSPweb.Url)
        End Try
    End Sub
    ''' <summary>
    ''' Walks the web tree recursively, adding each subweb's URL before descending into it.
    ''' GetSubwebsForCurrentUser returns only the subwebs the current user can access, so webs
    ''' outside that set and everything below them are left out.
    ''' </summary>
    Private Sub CollectSubWebUrls(ByVal objSPWeb As SPWeb)
        Dim objSPWebCollection As SPWebCollection
        Dim objTempSPWeb As SPWeb
        Dim weburl As String = String.Empty
        Try
            weburl = objSPWeb.Url
            objSPWebCollection = objSPWeb.GetSubwebsForCurrentUser()
            For Each objTempSPWeb In objSPWebCollection
                Try
                    'Need to Enumerate Subwebs
                    If NeedToCancelReportDataCollection2() Then
                        ' Exit Sub only leaves the current level of recursion, but each parent
                        ' level checks again before its next subweb, so the walk unwinds without
                        ' adding more URLs.
                        Exit Sub
                    End If
                    Common.ListOfUrlToCalculateData.Add(objTempSPWeb.Url)
                    CollectSubWebUrls(objTempSPWeb)

                Catch ex As Exception
                    ' An error in one subweb is logged and its siblings are still enumerated; only
                    ' the failing subweb's branch is cut short.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", "Enumerating each subwebs", ex.Message)

                Finally
                    ' Each subweb is disposed once its own subtree has been walked, even when that
                    ' walk threw.
                    If Not objTempSPWeb Is Nothing Then
                        objTempSPWeb.Dispose()
                        objTempSPWeb = Nothing
                    End If
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", ex.Message, weburl)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the per-URL rows of UsageHitsTable into UsagePageHitsTable and then deletes them from
    ''' the source. Because each delete also removes rows below the URL's path, a URL read later
    ''' finds nothing left when an earlier URL's path lies above it, so the ID-descending order
    ''' decides which URL claims shared rows.
    ''' </summary>
    Private Sub MovePageHitsToUsageTable(ByVal SPWebobject As SPWeb, ByVal urlList As List(Of String))
        Try
            Using connection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                If Not Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "UsagePageHitsTable" & Common.TaskTableName, "") Then
                    ' The three monthly report names get a four-column table; every other report
                    ' gets seven columns. Since the insert below uses select *, the source table
                    ' must have the same columns in the same order.
                    If Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Then
                        Using cmdCreateTables As New SqlCommand("Create Table UsagePageHitsTable" & Common.TaskTableName & " ( [URL] varchar(max),[UserName] varchar(max),[RecentDate] datetime,[RecentDayHits] integer)", connection)
                            cmdCreateTables.ExecuteNonQuery()
                        End Using
                    Else
                        Using cmdCreateTables As New SqlCommand("Create Table UsagePageHitsTable" & Common.TaskTableName & " ( [URL] varchar(max),[UserName] varchar(max),[TotalHits] integer,[RecentDate] datetime,[RecentDayHits] integer,[Last31DayHits] integer, [GetMethodCount] integer)", connection)
                            cmdCreateTables.ExecuteNonQuery()
                        End Using
                    End If
                End If

                ' A second connection carries the open reader, because SqlClient will not run
                ' other commands on a connection that has a reader open unless multiple active
                ' result sets are enabled.
                Using readerConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    Using cmdGetWebInfo As New SqlCommand("select DISTINCT AbsoluteUrl, ID from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", readerConnection)
                        ' bWhole is true only for a list holding exactly the single marker "All";
                        ' otherwise a URL is copied only when its full absolute URL string appears
                        ' in urlList.
                        Dim bWhole As Boolean = (urlList.Count = 1 AndAlso urlList(0) = "All")
                        Using dr As SqlDataReader = cmdGetWebInfo.ExecuteReader()
                            Dim webserverurl As String = String.Empty
                            Dim abspath As String = String.Empty
                            While dr.Read()
                                Dim method As String = String.Empty
                                Try
                                    webserverurl = dr.GetString(0)
                                    Dim uri As New Uri(webserverurl)
                                    abspath = uri.AbsolutePath
                                    ' Uri.AbsolutePath is still percent-encoded, so decoding turns
                                    ' "/sites/my%20site" into "/sites/my site" before it is
                                    ' compared with the [URL] column.
                                    abspath = HttpUtility.UrlDecode(abspath)

                                    If bWhole OrElse urlList.Contains(webserverurl) Then

                                        ' The match takes the path and the paths below it, so
                                        ' "/sites/a" does not take rows of "/sites/abc", nor
                                        ' "/sites/a_b" those of "/sites/axb", and a root path of
                                        ' "/" takes every remaining row.
                                        Using cmdGetUsersTotalHitTable As New SqlCommand("Insert into UsagePageHitsTable" & Common.TaskTableName & " select * from UsageHitsTable" & Common.TaskTableName & " where [URL] = @UrlPath or [URL] like @UrlPrefix escape '\'", connection)
                                            cmdGetUsersTotalHitTable.Parameters.AddWithValue("@UrlPath", abspath)
                                            cmdGetUsersTotalHitTable.Parameters.AddWithValue("@UrlPrefix", UrlsBelow(abspath))
                                            ' method records the step in progress so the log line
                                            ' in the Catch shows whether the copy or the flush
                                            ' failed.
                                            method = "Populating usage information from hits"
                                            ' Each statement may run for up to 300 seconds against
                                            ' a large hits table before it times out.
                                            cmdGetUsersTotalHitTable.CommandTimeout = 300
                                            cmdGetUsersTotalHitTable.ExecuteNonQuery()
                                        End Using
                                    End If

                                    ' The delete runs whether or not the URL was selected, so rows
                                    ' of unselected webs are also cleared from UsageHitsTable, and
                                    ' rows of a selected URL are removed only after they have been
                                    ' copied.
                                    Using cmdDeleteUsersTotalHitsTable As New SqlCommand("delete from UsageHitsTable" & Common.TaskTableName & " where [URL] = @UrlPath or [URL] like @UrlPrefix escape '\'", connection)
                                        cmdDeleteUsersTotalHitsTable.Parameters.AddWithValue("@UrlPath", abspath)
                                        cmdDeleteUsersTotalHitsTable.Parameters.AddWithValue("@UrlPrefix", UrlsBelow(abspath))
                                        method = "Flushing hits once the usage is retrieved"
                                        cmdDeleteUsersTotalHitsTable.CommandTimeout = 300
                                        cmdDeleteUsersTotalHitsTable.ExecuteNonQuery()
                                    End Using

                                Catch ex As Exception
                                    ' A failure on one URL is logged with the filter state, URL,
                                    ' decoded path and current step, and the loop continues with
                                    ' the next row.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInitialIntoDB()", "Filtering unwanted entries", bWhole, webserverurl, abspath, method, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInitialIntoDB()", ex.Message & vbTab & SPWebobject.Url)
        End Try

    End Sub
    ''' <summary>
    ''' Does the same copy-then-delete pass as MovePageHitsToUsageTable, moving rows from
    ''' UsersTotalHitsTable into UsageSiteHitsTable. The target table has one fixed six-column
    ''' layout, so the source must match it column for column.
    ''' </summary>
    Private Sub MoveSiteHitsToUsageTable(ByVal SPWebobject As SPWeb, ByVal urlList As List(Of String))
        Try
            Using connection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                If Not Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "UsageSiteHitsTable" & Common.TaskTableName, "") Then
                    Using cmdCreateTables As New SqlCommand("Create Table UsageSiteHitsTable" & Common.TaskTableName & " (  [URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer,[GetMethodCount] Integer)", connection)
                        cmdCreateTables.ExecuteNonQuery()
                    End Using
                End If

                Using readerConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    Using cmdGetWebInfo As New SqlCommand("select DISTINCT AbsoluteUrl, ID from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", readerConnection)
                        Dim bWhole As Boolean = (urlList.Count = 1 AndAlso urlList(0) = "All")
                        Using dr As SqlDataReader = cmdGetWebInfo.ExecuteReader()
                            Dim webserverurl As String = String.Empty
                            Dim abspath As String = String.Empty
                            While dr.Read()
                                Try
                                    webserverurl = dr.GetString(0)
                                    Dim uri As New Uri(webserverurl)
                                    abspath = uri.AbsolutePath
                                    abspath = HttpUtility.UrlDecode(abspath)

                                    ' The same selection rule as for page hits applies: every URL
                                    ' when the list is only "All", otherwise an exact match on the
                                    ' absolute URL.
                                    If bWhole OrElse urlList.Contains(webserverurl) Then

                                        Using command As New SqlCommand("Insert into UsageSiteHitsTable" & Common.TaskTableName & " select * from UsersTotalHitsTable" & Common.TaskTableName & " where [URL] = @UrlPath or [URL] like @UrlPrefix escape '\'", connection)
                                            command.Parameters.AddWithValue("@UrlPath", abspath)
                                            command.Parameters.AddWithValue("@UrlPrefix", UrlsBelow(abspath))
                                            command.ExecuteNonQuery()
                                        End Using
                                    End If

                                    ' Selected or not, each URL's rows and those below its path
                                    ' are removed from UsersTotalHitsTable, which leaves only rows
                                    ' under paths that no ListOfURL entry covers.
                                    Using command As New SqlCommand("delete from UsersTotalHitsTable" & Common.TaskTableName & " where [URL] = @UrlPath or [URL] like @UrlPrefix escape '\'", connection)
                                        command.Parameters.AddWithValue("@UrlPath", abspath)
                                        command.Parameters.AddWithValue("@UrlPrefix", UrlsBelow(abspath))
                                        command.ExecuteNonQuery()
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsInitialIntoDB()", "Filtering unwanted entries", bWhole, webserverurl, abspath, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsInitialIntoDB()", ex.Message & vbTab & SPWebobject.Url)
        End Try

    End Sub

    ''' <summary>
    ''' The LIKE pattern (ESCAPE '\') of the URLs below a path: a "_", "%" or "[" in the path
    ''' matches only itself.
    ''' </summary>
    Private Shared Function UrlsBelow(ByVal path As String) As String
        ' Trimming trailing slashes keeps the pattern from holding a double slash. For example,
        ' "/sites/a_b/" becomes "/sites/a\_b/%" and the root "/" becomes "/%". The backslash is
        ' escaped first, so the escapes added after it are not doubled.
        Return path.TrimEnd("/"c).Replace("\", "\\").Replace("%", "\%").Replace("_", "\_").Replace("[", "\[") & "/%"
    End Function

#End Region
End Class
