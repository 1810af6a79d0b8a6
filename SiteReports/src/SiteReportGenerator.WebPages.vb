' Collects one report row per web part on each .aspx page of a SharePoint web and writes each row
' to the report database through _reportAdapter as soon as it is built. WriteWebPagesInfo reads
' page metadata directly from the web application's content databases through
' QueryContentDatabases, adds each web part's stored size by matching storage keys, and then
' recurses into child webs. WriteListPagesInfo fills the same columns through the object model by
' walking list items that are .aspx files. Both methods share _reportTable, _reportAdapter,
' _reportScope and _reportName, and both check IsCancelled between items so a running report can
' stop partway through a web. In both, each row is added, sent with Update and cleared before the
' next one is built, so _reportTable holds at most one pending row.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint.WebPartPages
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls.WebParts
Imports Microsoft.SharePoint.Utilities

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Event number passed to LogStatus with the per-page status messages in WriteWebPagesInfo;
    ''' WriteListPagesInfo passes 0 instead.
    ''' </summary>
    Dim _olmEventNo As Integer

    ''' <summary>
    ''' Builds rows from content-database queries rather than from list items. Pages of webs that
    ''' fail either validity check are skipped, but their subwebs are also never visited, because
    ''' the recursion sits inside the same If block. Any exception that escapes the inner handlers
    ''' is logged, and the method returns without processing further subwebs of this web.
    ''' </summary>
    Private Sub WriteWebPagesInfo(ByVal currentWeb As SPWeb)
        Try
            If Not (currentWeb Is Nothing) Then
                ' Both checks are evaluated, because VB's And does not short-circuit.
                If CommonFunctions2.IsValidWeb2(currentWeb.Url) And CommonFunctions2.IsValidUrl(currentWeb.Url, _includeHidden, False, Nothing) Then
                    ' The marquee is started for every scope except 3, and only when marquee text
                    ' has been set.
                    If _reportScope <> 3 Then
                        If Not String.IsNullOrEmpty(_marqueeText) Then MarqueeRunner.OnTaskRunnerMarquee(False)
                    End If
                    Dim oList As SPList = Nothing
                    Dim ds, dsSizeCal As DataSet
                    ds = New DataSet
                    dsSizeCal = New DataSet
                    Dim dtsizeForWebparts, dt, dtsizeCal As DataTable
                    dtsizeForWebparts = New DataTable
                    Dim wfName, webpageURL As String
                    wfName = ""
                    webpageURL = ""
                    ' The page query returns only tables that have rows, one per content database
                    ' that holds .aspx documents for this web's ID.
                    ds = QueryContentDatabases(currentWeb, False)
                    ' The size query is not filtered by web, so it returns every web part size row
                    ' in every content database of the web application.
                    dsSizeCal = QueryContentDatabases(currentWeb, True)
                    ' Merging the tables into one allows a single Select per web part, whichever
                    ' database the row came from.
                    If Not (dsSizeCal Is Nothing) Then
                        For Each dtsizeCal In dsSizeCal.Tables
                            dtsizeForWebparts.Merge(dtsizeCal)
                        Next
                    End If
                    If Not (ds Is Nothing) And ds.Tables.Count > 0 Then
                        Dim dtws As DataTable
                        Dim drws As DataRow
                        ' For scope 3, EntryCount is reset and then set to the total number of
                        ' page rows across all databases, before any row is written. For example,
                        ' tables with 4 and 3 rows give EntryCount = 7.
                        If (_reportScope = 3) Then
                            EntryCount = 0
                            For Each dtws In ds.Tables
                                If Not (dtws Is Nothing) And dtws.Rows.Count > 0 Then
                                    For Each drws In dtws.Rows
                                        EntryCount = EntryCount + 1
                                    Next
                                End If
                            Next
                        End If
                        ' A failure anywhere in a table's row loop that is not caught inside it is
                        ' logged by the Catch below, and the remaining rows of that table are
                        ' skipped.
                        For Each dt In ds.Tables
                            If Not (dt Is Nothing) And dt.Rows.Count > 0 Then
                                Dim tblName As String = dt.TableName
                                Try
                                    For Each dr As DataRow In dt.Rows
                                        ' Cancellation is checked once per page, so rows that were
                                        ' already sent with Update stay in the database.
                                        If IsCancelled() Then Exit Sub
                                        ' The local names are crossed: fname holds the folder path
                                        ' from DirName, and DirName holds the file name from
                                        ' LeafName.
                                        Dim fname As String = dr("DirName")
                                        Dim DirName As String = dr("LeafName")
                                        wfName = String.Empty
                                        ' A page at the web root has an empty folder, so its URL
                                        ' is just "/" plus the file name. Otherwise it is
                                        ' "/folder/file.aspx".
                                        If String.IsNullOrEmpty(fname) Then
                                            webpageURL = String.Format("/{0}", DirName)
                                        Else
                                            webpageURL = String.Format("/{0}/{1}", fname, DirName)
                                        End If
                                        ' The title is the file name up to the last ".aspx". For
                                        ' example, "Home.aspx" gives "Home".
                                        wfName = DirName.Substring(0, DirName.LastIndexOf(".aspx"))
                                        ' The manager is obtained outside the Try below, so if
                                        ' this call throws, the error goes to the table-level
                                        ' Catch instead of the per-page one.
                                        Dim mgr As SPLimitedWebPartManager = currentWeb.GetLimitedWebPartManager(webpageURL.ToString, PersonalizationScope.Shared)
                                        Dim wpc As SPLimitedWebPartCollection = mgr.WebParts
                                        ' Reset for each page, so the status line below is logged
                                        ' once per page, after that page's first row is written.
                                        Dim IsAuthorAlreadyfetched As Boolean = False
                                        Try
                                            If Not (mgr Is Nothing) Then
                                                If wpc.Count > 0 Then

                                                    ' Each web part produces its own row. Page columns
                                                    ' are repeated, and the web part title and total
                                                    ' size differ from row to row.
                                                    For Each wp As Object In wpc
                                                        Try
                                                            Dim drPage As DataRow = _reportTable.NewRow()
                                                            drPage("Web Url") = currentWeb.Url
                                                            drPage("Web Title") = currentWeb.Title
                                                            drPage("Web Page Title") = wfName
                                                            drPage("Web Page Url") = webpageURL
                                                            drPage("Author") = dr("SetupPathUser")
                                                            ' The database timestamps are treated as UTC and
                                                            ' converted to the web's regional time zone.
                                                            drPage("Created On") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime((dr("TimeCreated")))
                                                            drPage("Last Modified") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(dr("TimeLastModified"))
                                                            ' Bytes are converted to KB, rounded to two places,
                                                            ' formatted with "#.00" and parsed back to Double.
                                                            ' For example, 2560 bytes gives 2.5.
                                                            drPage("Page Size (in KB)") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                            If wp IsNot Nothing Then
                                                                Dim wpStoreTitle As String = String.Empty
                                                                Try
                                                                    wpStoreTitle = wp.Title
                                                                    drPage("Web Part Title") = wpStoreTitle
                                                                    ' The storage key identifies the web part's stored
                                                                    ' record, and its string form is matched against
                                                                    ' tp_id in the size rows.
                                                                    Dim wa As String = mgr.GetStorageKey(CType(wp, System.Web.UI.WebControls.WebParts.WebPart)).ToString
                                                                    ' Only the first matching size row is used. With a
                                                                    ' page of 2048 bytes and tp_size 1024, the total is
                                                                    ' (2048 + 1024) / 1024 = 3.00 KB.
                                                                    Dim drsSize() As DataRow = dtsizeForWebparts.Select("[tp_id] = '" & wa & "'")
                                                                    Dim fileSize As Integer = 0
                                                                    If Not (drsSize Is Nothing) And drsSize.Length > 0 Then
                                                                        fileSize = drsSize(0)("tp_size")
                                                                        drPage("Total Size (in KB)") = CDbl(Format(Math.Round((dr("Size") + fileSize) / 1024, 2), "#.00"))
                                                                        fileSize = 0
                                                                        drsSize = Nothing
                                                                    Else
                                                                        ' With no matching size row, the total equals the
                                                                        ' page size.
                                                                        drPage("Total Size (in KB)") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                                    End If
                                                                Catch ex As Exception
                                                                    ' If reading the title or size fails, the error is
                                                                    ' logged here, and the row is still added below
                                                                    ' without those columns.
                                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()-if webpart exist - webpart not nothing" & _reportName, wp.Title, ex.Message)
                                                                End Try
                                                            Else
                                                                drPage("Total Size (in KB)") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                                drPage("Web Part Title") = String.Empty
                                                            End If
                                                            _reportTable.Rows.Add(drPage)
                                                            If Not (drPage Is Nothing) Then
                                                                drPage = Nothing
                                                            End If
                                                            ' Update writes the single new row, and Rows.Clear
                                                            ' then removes it from the table without marking it
                                                            ' deleted, so the next Update does not delete it
                                                            ' from the database.
                                                            _reportAdapter.Update(_reportTable)
                                                            _reportTable.Rows.Clear()
                                                            If Not IsAuthorAlreadyfetched Then
                                                                LogStatus("Retrieving Web Pages information for web page '" & webpageURL & "' from '" & IIf(currentWeb.Title.ToString <> "", currentWeb.Title, currentWeb.Url) & "'", _olmEventNo)
                                                                IsAuthorAlreadyfetched = True
                                                            End If
                                                        Catch ex As Exception
                                                            ' A failure on one web part is logged, and the loop
                                                            ' moves on to the next web part of the same page.
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()-webpage doesnot exist- webpart " & _reportName, ex.Message & vbTab & currentWeb.Url)
                                                        End Try
                                                    Next
                                                Else
                                                    ' A page without web parts still gets exactly one
                                                    ' row, with an empty web part title and a total size
                                                    ' equal to the page size.
                                                    Dim drPage As DataRow = _reportTable.NewRow()
                                                    drPage("Web Url") = currentWeb.Url
                                                    drPage("Web Title") = currentWeb.Title
                                                    drPage("Web Page Title") = wfName
                                                    drPage("Web Page Url") = webpageURL
                                                    drPage("Author") = dr("SetupPathUser")
                                                    drPage("Created On") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime((dr("TimeCreated")))
                                                    drPage("Last Modified") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(dr("TimeLastModified"))
                                                    drPage("Page Size (in KB)") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                    drPage("Total Size (in KB)") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                    drPage("Web Part Title") = String.Empty
                                                    _reportTable.Rows.Add(drPage)
                                                    If Not (drPage Is Nothing) Then
                                                        drPage = Nothing
                                                    End If
                                                    _reportAdapter.Update(_reportTable)
                                                    _reportTable.Rows.Clear()
                                                    If Not IsAuthorAlreadyfetched Then
                                                        LogStatus("Retrieving Web Pages information for web page '" & webpageURL & "' from '" & IIf(currentWeb.Title.ToString <> "", currentWeb.Title, currentWeb.Url) & "'", _olmEventNo)
                                                        IsAuthorAlreadyfetched = True
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' A failure while listing or writing this page's web
                                            ' parts is logged, and the loop continues with the
                                            ' next page.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()- webpage doesnot exist  - " & _reportName, ex.Message & vbTab & currentWeb.Url)
                                        Finally
                                            ' Runs for every page whose manager was created,
                                            ' whether or not writing succeeded, and releases both
                                            ' the manager and the web it holds.
                                            If Not (mgr Is Nothing) Then
                                                mgr.Web.Dispose()
                                                mgr.Dispose()
                                            End If
                                        End Try
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()- webpage doesnot exist  - " & _reportName, ex.Message, tblName, webpageURL, currentWeb.Url)
                                End Try
                            End If
                        Next
                        ds = Nothing
                    End If
                    ' The "Web Parts Utilization" report covers only the starting web. Other
                    ' reports recurse for scopes 1 and 2.
                    If _reportName <> "Web Parts Utilization" Then
                        If _reportScope = 2 Or _reportScope = 1 Then
                            Dim webc As SPWebCollection
                            Dim wb As SPWeb
                            ' Only subwebs that the current user can access are visited. Each one
                            ' has its permissions checked before its pages are collected.
                            webc = currentWeb.GetSubwebsForCurrentUser
                            For Each wb In webc
                                Try
                                    ' Exit Sub here still runs the Finally block, so the subweb is
                                    ' disposed on cancellation as well.
                                    If IsCancelled() Then Exit Sub
                                    CheckSitePermissions(wb)
                                    WriteWebPagesInfo(wb)
                                Finally
                                    wb.Dispose()
                                End Try
                            Next
                        End If
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB() - " & _reportName, Err.Number & vbTab & ex.Message & vbTab & currentWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the selected query against every content database of the web's application and returns
    ''' a DataSet holding one table per database that returned rows. The DataSet is never Nothing,
    ''' but it can be empty. If an error occurs, the tables gathered before the failure are
    ''' returned.
    ''' </summary>
    Private Function QueryContentDatabases(ByVal currentWeb As SPWeb, Optional ByVal isSizeQuery As Boolean = False) As DataSet
        Dim wfid As String = ""
        Dim SqlQuery As String = ""
        Dim ds As DataSet = New DataSet
        Dim dt As DataTable = New DataTable
        Dim wfsda As SqlDataAdapter = Nothing
        Dim cn As SqlConnection = Nothing
        Dim cDB As SPContentDatabase = Nothing
        Dim connectionstr As String = ""
        Dim webapp As SPWebApplication = Nothing
        Try
            webapp = currentWeb.Site.WebApplication
            If isSizeQuery Then
                ' This query has no WHERE clause, so the caller receives size rows for all web
                ' parts in the database.
                SqlQuery = "Select tp_size,tp_id from AllWebparts "
            Else
                ' The filter string is used only to decide whether the page query runs; the query
                ' itself filters through the @WebID parameter.
                wfid = BuildWebIdFilter(currentWeb)
                SqlQuery = "Select distinct DirName,LeafName,TimeCreated,TimeLastModified,Size,SetupPathUser from AllDocs where Extension='aspx' and (WebID=@WebID)"
            End If
            ' Each database gets its own connection, which is closed before the next one is
            ' opened.
            If webapp.ContentDatabases.Count > 0 Then
                For Each cDB In webapp.ContentDatabases
                    connectionstr = cDB.DatabaseConnectionString
                    cn = New SqlConnection(connectionstr)
                    cn.Open()
                    If Not (cn Is Nothing) And cn.State = ConnectionState.Open Then
                        Dim isQuery As Boolean = False
                        If isSizeQuery Then
                            isQuery = True
                        Else
                            ' The page query is skipped when the filter is empty, which
                            ' BuildWebIdFilter returns only for a null web or after an error.
                            isQuery = Not (String.IsNullOrEmpty(wfid))
                        End If
                        If isQuery Then
                            wfsda = New SqlDataAdapter(SqlQuery, cn)
                            If Not isSizeQuery Then
                                ' The web's GUID is bound as a parameter rather than placed in the
                                ' SQL text.
                                wfsda.SelectCommand.Parameters.AddWithValue("@WebID", currentWeb.ID)
                            End If
                            dt = New DataTable
                            wfsda.Fill(dt)
                            ' Empty results are dropped, so the caller can treat every table it
                            ' receives as having rows.
                            If Not (dt Is Nothing) And dt.Rows.Count > 0 Then
                                ds.Tables.Add(dt)
                            End If
                        End If
                    End If
                    ' This close runs only when no exception occurred. On failure, the Catch
                    ' disposes the connection that was open at the time.
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn = Nothing
                    End If
                    If Not (dt Is Nothing) Then
                        dt = Nothing
                    End If
                    If Not (wfsda Is Nothing) Then
                        wfsda = Nothing
                    End If
                    connectionstr = ""
                Next
            End If
            SqlQuery = ""
            wfid = ""
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "PopulateContentDBRecords()", Err.Number & vbTab & Err.Description)
            If Not (cn Is Nothing) Then cn.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns "WebID='&lt;guid&gt;'" for the given web, or an empty string when the web is
    ''' Nothing. On Error GoTo L0 logs any failure, and Resume Next continues from the statement
    ''' after the one that failed.
    ''' </summary>
    Private Function BuildWebIdFilter(ByVal currentWeb As SPWeb) As String
        BuildWebIdFilter = ""
        On Error GoTo L0
        If Not (currentWeb Is Nothing) Then
            BuildWebIdFilter = " WebID='" & currentWeb.ID.ToString & "'"
            BuildWebIdFilter = Trim(BuildWebIdFilter)
        End If
        Exit Function
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteGUID()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Fills the same report columns as WriteWebPagesInfo, but walks every item in every list of
    ''' the web and takes each .aspx file's data from the object model. Because of On Error with
    ''' Resume Next, a failing statement is logged, and execution continues with the next statement
    ''' instead of leaving the method.
    ''' </summary>
    Private Sub WriteListPagesInfo(ByVal currentWeb As SPWeb)
        On Error GoTo L0
        If Not (currentWeb Is Nothing) Then
            If CommonFunctions2.IsValidWeb2(currentWeb.Url) And CommonFunctions2.IsValidUrl(currentWeb.Url, _includeHidden, False, Nothing) Then
                LogStatus("Retrieving Web Pages information for '" & IIf(currentWeb.Title.ToString <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
                Dim spl As SPList = Nothing
                Dim chartitle As String
                chartitle = ""
                Dim spc As SPListCollection = currentWeb.Lists
                For Each spl In spc
                    If Not (spl Is Nothing) Then
                        For Each spli As SPListItem In spl.Items
                            If IsCancelled() Then Exit Sub
                            ' Folders and other non-file items are skipped. Only files whose URL
                            ' ends in ".aspx" are turned into rows.
                            If spli.FileSystemObjectType = SPFileSystemObjectType.File Then
                                If Not (spli.File Is Nothing) Then
                                    LogStatus("Retrieving Web Pages information for '" & spli.File.Url & "' in '" & IIf(currentWeb.Title.ToString <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
                                    If spli.File.Url.EndsWith(".aspx") Then
                                        Dim lwpm As SPLimitedWebPartManager = spli.File.GetLimitedWebPartManager(System.Web.UI.WebControls.WebParts.PersonalizationScope.Shared)
                                        ' As in WriteWebPagesInfo, a page with web parts gets one
                                        ' row per web part, and a page without them gets a single
                                        ' row.
                                        If lwpm.WebParts.Count <> 0 Then
                                            For Each wp As WebPartPages.WebPart In lwpm.WebParts
                                                Dim drPage As DataRow = _reportTable.NewRow
                                                drPage("Web Url") = currentWeb.Url
                                                drPage("Web Title") = currentWeb.Title
                                                ' Drops the last five characters, which are ".aspx"
                                                ' because of the EndsWith check above. For example,
                                                ' "Home.aspx" gives "Home".
                                                drPage("Web Page Title") = Left(spli.File.Name, Len(spli.File.Name) - 5)
                                                drPage("Web Page Url") = spli.File.Url
                                                ' Keeps the text after the first "#" in the Created
                                                ' By value. For example, "12;#Name" gives "Name".
                                                ' When there is no "#", InStr returns 0, so Mid
                                                ' starts at position 1 and the whole value is kept.
                                                drPage("Author") = Mid(spli.File.Item("Created By").ToString, InStr(spli.File.Item("Created By"), "#") + 1)
                                                drPage("Created On") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(spli.File.TimeCreated)
                                                drPage("Last Modified") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(spli.File.TimeLastModified)
                                                drPage("Page Size (in KB)") = CDbl(Format(Math.Round((spli.File.Length / 1024), 2), "#.00"))
                                                ' TotalLength is used here, whereas
                                                ' WriteWebPagesInfo adds stored web part sizes to
                                                ' the page size itself.
                                                drPage("Total Size (in KB)") = CDbl(Format(Math.Round((spli.File.TotalLength / 1024), 2), "#.00"))
                                                drPage("Web Part Title") = wp.Title.ToString
                                                _reportTable.Rows.Add(drPage)
                                                If Not (drPage Is Nothing) Then
                                                    drPage = Nothing
                                                End If
                                                ' One row is written and then cleared, for the same
                                                ' reason as in WriteWebPagesInfo.
                                                _reportAdapter.Update(_reportTable)
                                                _reportTable.Rows.Clear()
                                            Next
                                        Else
                                            Dim drPage As DataRow = _reportTable.NewRow
                                            drPage("Web Url") = currentWeb.Url
                                            drPage("Web Title") = currentWeb.Title
                                            drPage("Web Page Title") = Left(spli.File.Name, Len(spli.File.Name) - 5)
                                            drPage("Web Page Url") = spli.File.Url
                                            drPage("Author") = Mid(spli.File.Item("Created By").ToString, InStr(spli.File.Item("Created By"), "#") + 1)
                                            drPage("Created On") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(spli.File.TimeCreated)
                                            drPage("Last Modified") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(spli.File.TimeLastModified)
                                            drPage("Page Size (in KB)") = CDbl(Format(Math.Round((spli.File.Length / 1024), 2), "#.00"))
                                            drPage("Total Size (in KB)") = CDbl(Format(Math.Round((spli.File.TotalLength / 1024), 2), "#.00"))
                                            ' chartitle is never assigned after its
                                            ' initialisation, so pages without web parts get an
                                            ' empty web part title.
                                            drPage("Web Part Title") = chartitle
                                            _reportTable.Rows.Add(drPage)
                                            If Not (drPage Is Nothing) Then
                                                drPage = Nothing
                                            End If
                                            _reportAdapter.Update(_reportTable)
                                            _reportTable.Rows.Clear()
                                        End If
                                        ' Disposes the manager and its web once the page's rows
                                        ' are written.
                                        If Not (lwpm Is Nothing) Then
                                            lwpm.Web.Dispose()
                                            lwpm.Dispose()
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                If _reportName <> "Web Parts Utilization" Then
                    ' Recursion here happens only for scope 2, and it continues through
                    ' WriteWebPagesInfo rather than this method, so deeper levels use the database
                    ' path.
                    If _reportScope = 2 Then
                        Dim web As SPWeb
                        Dim spwc As SPWebCollection
                        spwc = currentWeb.Webs
                        For Each web In spwc
                            ' The subweb is disposed before exiting, because this loop has no
                            ' Finally block to do it.
                            If IsCancelled() Then
                                web.Dispose()
                                Exit Sub
                            End If
                            CheckSitePermissions(web)
                            WriteWebPagesInfo(web)
                            web.Dispose()
                        Next
                        spwc = Nothing
                    End If
                End If
            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & currentWeb.Url)
        ' Resume Next continues after the failing statement, so one bad item or page does not stop
        ' the rest of the walk.
        Resume Next
    End Sub
End Class
