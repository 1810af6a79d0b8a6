' Collects data for several site usage reports (monthly page hits and visitors, hits summaries,
' web part galleries and web pages) from SharePoint webs and writes it to report tables in a SQL
' database. The entry methods pick the webs to visit from `_reportScope`. Scope 1 walks every site
' collection of the web application, and the other scopes open the site at `_siteUrl`. For each
' web they check permission, post progress, and hand the web to a writer method. The writers
' either read IIS-log based data or usage data, depending on the global `IISLogBasedUsageReport`
' flag. The methods share `_reportTable`, `_reportAdapter`, `_resultsByUrl` and `_dbConnection`,
' poll `NeedToCancelReportDataCollection2` to stop early, and log errors and then carry on rather
' than abort.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Gets a hit result string for one web from `SiteHitsCollector.GetHits2` and keeps it in
    ''' `_resultsByUrl` under the web URL. For scopes 1 and 2 it then recurses into the subwebs the
    ''' current user can see, passing `isRootWeb` as False at every deeper level.
    ''' </summary>
    Private Sub ProcessMonthlyPageHitsInfo(ByVal currentWeb As SPWeb, ByVal isRootWeb As Boolean)
        ' With `On Error GoTo L0` and `Resume Next` in the handler, a failing statement is logged
        ' and execution continues at the next statement, so one bad web does not stop the walk.
        On Error GoTo L0

        Dim hitsType As Integer

        Dim hitsResult As String

        Dim hitsCollector As CommonFunctions2.SiteHitsCollector

        If Not (currentWeb Is Nothing) Then


            If CommonFunctions2.IsValidUrl(currentWeb.Url, Me._isScheduledTask, False, Nothing) Then
                ' Only the exact endings "/Sites" and "/sites" are matched, so a URL ending in
                ' "/SITES" is still processed. A matching web gets no hit collection and no subweb
                ' walk.
                If currentWeb.Url.EndsWith("/Sites") Or currentWeb.Url.EndsWith("/sites") Then
                    Exit Sub
                End If

                ' The hit type is 1 only when the report name equals "Site Visitors - Monthly
                ' Usage" exactly, case included; every other report uses 0.
                hitsType = 0

                If Me._reportName = "Site Visitors - Monthly Usage" Then
                    hitsType = 1
                End If


                hitsResult = ""

                hitsCollector = New CommonFunctions2.SiteHitsCollector(currentWeb.Url, hitsType, "Old", Me._reportScope, Me._dbConnection, isRootWeb)

                hitsResult = hitsCollector.GetHits2()

                ' The daily hits table is dropped after every web's collection and before any
                ' subweb is visited. Each later `GetHits2` call therefore runs after the previous
                ' web's table is gone.
                Call Pelvera.PELMEDOR.DataTableOperations.DropRequestedTable(Me._dbConnection, "SiteDailyHitsTable")

                ' At scope 3 the hits are still collected, but nothing is stored in
                ' `_resultsByUrl`.
                If Not (Me._reportScope = 3) Then

                    ' VB's `=` treats `Nothing` as equal to an empty string, so this
                    ' non-short-circuit `And` does not throw when `hitsResult` is `Nothing`.
                    If Not (hitsResult Is Nothing) And Not (hitsResult = String.Empty) Then
                        ' The first result stored for a URL wins, and a later result for the same
                        ' URL is dropped.
                        If Not Me._resultsByUrl.ContainsKey(currentWeb.Url) Then
                            Me._resultsByUrl.Add(currentWeb.Url, hitsResult)
                        End If

                    End If

                End If

                hitsResult = ""

                hitsCollector = Nothing


                If Me._reportScope = 2 Or Me._reportScope = 1 Then

                    Dim subWebs As SPWebCollection = currentWeb.GetSubwebsForCurrentUser
                    For Each subWeb As SPWeb In subWebs
                        ' `Exit Sub` leaves only this recursion level. Each parent loop then
                        ' checks for cancellation on its next pass and exits in turn, so the whole
                        ' walk unwinds.
                        If Me.NeedToCancelReportDataCollection2() = True Then subWeb.Dispose() : Exit Sub
                        Me.CheckSitePermission2(subWeb)


                        Call UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" _
                                   & IIf(Not (subWeb.Title = ""), subWeb.Title, subWeb.Url) & "'", 0)


                        If Not (currentWeb.Url.EndsWith("/Sites") Or currentWeb.Url.EndsWith("/sites")) Then
                            Me.ProcessMonthlyPageHitsInfo(subWeb, False)
                        End If
                        ' Each enumerated subweb is disposed after its own recursive walk has
                        ' finished, so no more than one open subweb per level is held at a time.
                        subWeb.Dispose()
                    Next
                    subWebs = Nothing
                End If

            End If
        End If

        Exit Sub
L0:
        ' The log line holds the error number, description and web URL, tab-separated, after which
        ' the next statement runs.
        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ProcessMonthlyPageHitsInfo()", Err.Number & vbTab & Err.Description & vbTab & currentWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Entry point for the visitors report. At scope 1 it opens every web in the web application
    ''' but writes only the root webs. At other scopes it writes the single web opened from
    ''' `_siteUrl`.
    ''' </summary>
    Private Sub GetSiteVisitorsInformation()
        On Error GoTo L0

        Dim currentWeb As SPWeb = Nothing
        Dim site As SPSite = Nothing

        Me.UpdateProgressStatus2("Retrieving details for '" + Me._siteUrl + "'", 0)

        ' Scope 1 opens every web of every site collection in the web application. Each web is
        ' disposed as soon as it is done, and each site collection once its webs are done.
        If Me._reportScope = 1 Then

            ' `_siteUrl` must be an absolute URL, because it is turned into a `Uri` to find the
            ' web application.
            Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(Me._siteUrl))

            If Not (webApplication Is Nothing) Then

                Dim siteCollections As SPSiteCollection = webApplication.Sites

                For Each siteCollection As SPSite In siteCollections

                    Dim allWebs As SPWebCollection = siteCollection.AllWebs

                    For Each currentWeb In allWebs

                        ' On cancellation, both the current web and its site collection are
                        ' disposed before the method returns.
                        If Me.NeedToCancelReportDataCollection2() = True Then currentWeb.Dispose() : siteCollection.Dispose() : Exit Sub
                        Me.CheckSitePermission2(currentWeb)

                        ' When marquee text is set, the marquee is switched off before each web is
                        ' handled.
                        If Not String.IsNullOrEmpty(Me._marqueeText) Then
                            TaskRunnerEvents.OnTaskRunnerMarquee(False)
                        End If

                        Call UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" _
                                   & IIf(Not (currentWeb.Title = ""), currentWeb.Title, currentWeb.Url) & "'", 0)

                        ' Writing the root web covers its subwebs too, so the other webs are not written here.
                        If currentWeb.IsRootWeb Then Me.WriteSiteVisitorsInfoIntoDB(currentWeb)

                        currentWeb.Dispose()


                    Next

                    allWebs = Nothing

                    siteCollection.Dispose()


                Next

                siteCollections = Nothing

                webApplication = Nothing

            End If


        Else

            ' `site` and `currentWeb` are method-level variables so that the shared cleanup after
            ' the `If` block disposes them.
            site = New SPSite(Me._siteUrl)

            currentWeb = site.OpenWeb

            Me.CheckSitePermission2(currentWeb)

            If Not String.IsNullOrEmpty(Me._marqueeText) Then
                TaskRunnerEvents.OnTaskRunnerMarquee(False)
            End If

            Me.UpdateProgressStatus2("Retrieving " + Me._reportName + " information for '" _
                       + IIf(Not (currentWeb.Title = ""), currentWeb.Title, currentWeb.Url) + "'", 0)

            Me.WriteSiteVisitorsInfoIntoDB(currentWeb)

        End If

        ' After scope 1, `currentWeb` still refers to the last web enumerated in the loop, so it
        ' is closed and disposed here as well.
        If Not (currentWeb Is Nothing) Then

            currentWeb.Close()


            currentWeb.Dispose()

            currentWeb = Nothing

        End If

        If Not (site Is Nothing) Then
            site.Dispose()
            site = Nothing
        End If

        Exit Sub
L0:
        ' `_siteUrl` is logged in place of a web URL when no web has been assigned yet, for
        ' example when the `SPSite` constructor fails.
        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteVisitorsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(currentWeb Is Nothing, Me._siteUrl, currentWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Chooses the data source by the global `IISLogBasedUsageReport` flag. In IIS-log mode, scope
    ''' 1 takes its webs from the ListOfURL task table, scope 2 from the shared URL list, and scope
    ''' 3 uses the given web. Otherwise it calls `WriteVisitorsFromUsageData` for the given web,
    ''' whatever the scope.
    ''' </summary>
    Private Sub WriteSiteVisitorsInfoIntoDB(ByVal currentWeb As SPWeb)
        Try

            ' The progress message names `_siteUrl`, not the web passed in.
            Call UpdateProgressStatus2("Working on '" + Me._siteUrl + "'", 0)

            If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport Then

                If Me._reportScope = 1 Then

                    Try
                        ' This connection is separate from `_dbConnection` and is closed by the
                        ' `Using` block, including on `Exit Sub` or an exception.
                        Using tempConn As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            Dim Data_AffectedRows As Integer
                            ' Table names are the base name plus the task table suffix.
                            ' `COUNT([URL])` counts only non-null URLs, so if none exist no web is
                            ' processed at scope 1.
                            Using cmd As New SqlCommand("select count([URL]) from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "", tempConn)
                                Data_AffectedRows = CInt(cmd.ExecuteScalar)
                            End Using
                            If Data_AffectedRows > 0 Then
                                ' Rows come back with ID descending, and column index 2
                                ' (`AbsoluteUrl`) is the address each site is opened from.
                                ' `DISTINCT` spans all three columns, so the same address with
                                ' different IDs is visited more than once.
                                Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Pelvera.PELMEDOR.Common.TaskTableName & "]  order by ID desc", tempConn)
                                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                                        Dim webUrl As String
                                        While dr.Read()
                                            webUrl = String.Empty
                                            ' Errors are caught per web and logged with that web's
                                            ' URL, and the reader moves on to the next row.
                                            Try
                                                ' Exiting here runs the enclosing `Using` blocks, so
                                                ' the reader, command and connection are all
                                                ' disposed.
                                                If Me.NeedToCancelReportDataCollection2 Then Exit Sub
                                                webUrl = dr.GetString(2)
                                                Using site As New SPSite(webUrl)
                                                    Using web As SPWeb = site.OpenWeb
                                                        Me.WriteUsageFromIisLog(web)
                                                    End Using
                                                End Using

                                            Catch ex As Exception
                                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Processing usage page hits for every web", webUrl, ex.Message)
                                            End Try

                                        End While
                                    End Using
                                End Using
                            End If
                        End Using

                    Catch ex As Exception
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                End If

                If Me._reportScope = 2 Then
                    Dim webUrl As String
                    Try
                        ' `Reverse()` is called on the shared list and its return value is not
                        ' kept, so the loop relies on the list's own order after the call. For an
                        ' in-place `List` reversal each call flips the order, e.g. [a, b, c]
                        ' becomes [c, b, a]. `WriteSiteHitsSummaryInfoIntoDB` reverses the same
                        ' list again.
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each webUrl In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                ' Cancellation leaves the whole method, not just this loop.
                                If Me.NeedToCancelReportDataCollection2 Then Exit Sub
                                Using site As New SPSite(webUrl)
                                    Using web As SPWeb = site.OpenWeb
                                        Me.WriteUsageFromIisLog(web)
                                    End Using
                                End Using

                            Catch ex As Exception
                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try

                        Next webUrl
                    Catch ex As Exception
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                End If

                ' Scope 3 writes only the web passed in, with no lookup of other URLs.
                If Me._reportScope = 3 Then
                    Me.WriteUsageFromIisLog(currentWeb)
                End If
            Else
                Me.WriteVisitorsFromUsageData(currentWeb)

            End If

        Catch ex As Exception
            ' This outer handler catches failures that the inner blocks do not, such as the
            ' non-IIS path or scope 3, and logs the given web's URL.
            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB()", ex.Message + vbTab + currentWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same scope dispatch as `WriteSiteVisitorsInfoIntoDB`, but writes hit summaries via
    ''' `WriteSiteHitsSummaryFromIisLog` or `WriteSiteHitsSummaryFromUsageData`.
    ''' </summary>
    Private Sub WriteSiteHitsSummaryInfoIntoDB(ByVal currentWeb As SPWeb)
        Try
            If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport Then


                If Me._reportScope = 1 Then
                    Try
                        Using tempConn As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            Dim Data_AffectedRows As Integer
                            ' The gate here counts non-null `[ttotal]` values instead of URLs.
                            ' With zero such rows, scope 1 writes nothing.
                            Using cmd As New SqlCommand("select count([ttotal]) from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "", tempConn)
                                Data_AffectedRows = CInt(cmd.ExecuteScalar)
                            End Using
                            If Data_AffectedRows > 0 Then
                                ' The same ordered, `DISTINCT` URL list as the visitors method is
                                ' used, and each site is opened from `AbsoluteUrl` (column 2).
                                Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Pelvera.PELMEDOR.Common.TaskTableName & "]  order by ID desc", tempConn)
                                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                                        Dim webUrl As String
                                        While dr.Read()
                                            webUrl = String.Empty
                                            Try
                                                If Me.NeedToCancelReportDataCollection2 Then Exit Sub
                                                webUrl = dr.GetString(2)
                                                Using site As New SPSite(webUrl)
                                                    Using web As SPWeb = site.OpenWeb
                                                        Me.WriteSiteHitsSummaryFromIisLog(web)
                                                    End Using
                                                End Using

                                            Catch ex As Exception
                                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", webUrl, ex.Message)
                                            End Try

                                        End While
                                    End Using
                                End Using
                            End If
                        End Using

                    Catch ex As Exception
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                End If

                If Me._reportScope = 2 Then
                    Dim webUrl As String
                    Try
                        ' Reversing the shared list again undoes the reversal made by
                        ' `WriteSiteVisitorsInfoIntoDB` when both methods run with it in place.
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each webUrl In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                If Me.NeedToCancelReportDataCollection2 Then Exit Sub
                                Using site As New SPSite(webUrl)
                                    Using web As SPWeb = site.OpenWeb
                                        Me.WriteSiteHitsSummaryFromIisLog(web)
                                    End Using
                                End Using

                            Catch ex As Exception
                                Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try

                        Next webUrl
                    Catch ex As Exception
                        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                End If

                If Me._reportScope = 3 Then
                    Me.WriteSiteHitsSummaryFromIisLog(currentWeb)
                End If
            Else
                Me.WriteSiteHitsSummaryFromUsageData(currentWeb)

            End If

        Catch ex As Exception
            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB()", ex.Message + vbTab + currentWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Copies rows from the temp usage table into `_reportTable` and saves each one through
    ''' `_reportAdapter`. When there are hits, it first aggregates per web: A sums the totals and
    ''' takes the latest day, and B sums each day's hits. The join keeps B's row for A's latest day.
    ''' Example: rows (total 10, day 3, day hits 2), (7, day 5, 1) and (1, day 5, 3) give Total Hits
    ''' 18, Recent Day 5 and Recent Day Hits 4.
    ''' </summary>
    Private Sub TransferDataToSiteHitsSummaryTable()
        On Error GoTo L0

        Dim usageTable As DataTable
        Dim sourceRow As DataRow
        Dim sourceRows As DataRowCollection

        If Me._hasNoHits = False Then
            ' Within each B group every row shares one `[Recent Day]`, so it is the join on
            ' `A.[Recent Day]` that picks the latest day.
            usageTable = Pelvera.PELMEDOR.Data.OpenQuery("SELECT " & _
                                                   " A.[Web URL]," & _
                                                   " A.[Web Title]," & _
                                                   " A.[Total Hits]," & _
                                                   " A.[Last 31 day hits],  " & _
                                                   " A.[Recent Day]," & _
                                                   " B.[Recent Day Hits] " & _
                                                   " FROM (" & _
                                                   "  SELECT  " & _
                                                   " [Web URL]," & _
                                                   " [Web Title]," & _
                                                   " Sum([Total Hits]) As [Total Hits],  " & _
                                                   " Sum([Last 31 day hits]) as [Last 31 day hits]," & _
                                                   " Max([Recent Day]) as [Recent Day] " & _
                                                   " FROM SiteUsageTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & _
                                                   " GROUP BY [Web URL], [Web Title] " & _
                                                   " ) A," & _
                                                   " (" & _
                                                   "  SELECT  " & _
                                                   " [Web URL]," & _
                                                   " [Web Title]," & _
                                                   " [Recent Day]," & _
                                                   " Sum([Recent Day Hits]) As [Recent Day Hits] " & _
                                                   " FROM SiteUsageTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & _
                                                   " GROUP BY [Web URL], [Web Title], [Recent Day] " & _
                                                   " HAVING [Recent Day] = Max([Recent Day]) " & _
                                                   " ) B " & _
                                                   " WHERE A.[Web URL] = B.[Web URL] " & _
                                                   " AND A.[Web Title] = B.[Web Title] " & _
                                                   " AND A.[Recent Day] = B.[Recent Day]", Me._dbConnection, "", False)
        Else
            ' When `_hasNoHits` is set, the raw rows are copied without aggregation. The temp
            ' table must then hold all six columns read below.
            usageTable = Pelvera.PELMEDOR.Data.OpenQuery("Select * from  SiteUsageTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "", Me._dbConnection, "", False)
        End If

        If Not (usageTable Is Nothing) Then

            sourceRows = usageTable.Rows

            For Each sourceRow In sourceRows
                Dim Opdr As DataRow = Me._reportTable.NewRow

                Opdr.Item("Web Title") = sourceRow.Item("Web Title")
                ' The column is found despite the "URl" spelling, because `DataTable` column
                ' lookup by name falls back to a case-insensitive match.
                Opdr.Item("Web URl") = sourceRow.Item("Web URL")
                Opdr.Item("Total Hits") = sourceRow.Item("Total Hits")
                Opdr.Item("Last 31 day hits") = sourceRow.Item("Last 31 day hits")
                Opdr.Item("Recent Day") = sourceRow.Item("Recent Day")
                Opdr.Item("Recent Day Hits") = sourceRow.Item("Recent Day Hits")
                Me._reportTable.Rows.Add(Opdr)
                If Not (Opdr Is Nothing) Then
                    Opdr = Nothing
                End If
                ' `Update` runs after every added row. By default the adapter accepts changes
                ' after saving, so rows that are already saved are not inserted again, although
                ' they stay in `_reportTable`.
                Me._reportAdapter.Update(Me._reportTable)

            Next

            sourceRow = Nothing
            sourceRows = Nothing

            usageTable.Dispose()
            usageTable = Nothing

        End If

        Exit Sub
L0:
        ' After logging, execution resumes at the next statement, so a failed column copy still
        ' lets the row be added and saved.
        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "TransferDataToSiteHitsSummaryTable()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns an empty string for null or empty input; otherwise it tries `SPUtility` localization
    ''' for the given locale.
    ''' </summary>
    Private Function GetLocalizedText(ByVal text As String, Optional ByVal localeId As UInteger = 0) As String
        Dim localizedText As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(text) Then
                ' The input is stored first so that, if localization throws, the original text is
                ' returned instead of an empty string.
                localizedText = text
                ' The text is passed both as the source and as the default resource file. A
                ' `localeId` of 0 is used when the caller gives none.
                localizedText = SPUtility.GetLocalizedString(text, text, localeId)
            End If
        Catch ex As Exception
            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetLocalizedString", ex.Message)
        End Try
        Return localizedText
    End Function

    ''' <summary>
    ''' Writes one row per .dwp or .webpart file in the web part gallery of the web's site
    ''' collection. Unless the report is "Web Parts Utilization", it then recurses into subwebs for
    ''' scopes 1 and 2. Subwebs in the same collection read the same gallery, and their rows differ
    ''' only in web URL and title.
    ''' </summary>
    Private Sub WriteSiteWebPartsInfoIntoDB(ByVal currentWeb As SPWeb)
        On Error GoTo L0

        If Not (currentWeb Is Nothing) Then

            If CommonFunctions2.IsValidUrl(currentWeb.Url, Me._isScheduledTask, False, Nothing) Then

                ' The web's language ID goes through `CultureInfo`, which throws for an
                ' unsupported culture. Under `Resume Next`, that leaves `LCID` at 0 for the rest
                ' of the method.
                Dim languageId As Integer = CInt(currentWeb.Language)
                Dim ci As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(languageId)
                Dim LCID As Integer = ci.LCID
                ' Opens the site collection that contains this web. It is disposed after the
                ' gallery loop, or before a cancelled exit.
                Dim siteCollection As New SPSite(currentWeb.Url)
                Dim webPartGallery As SPList = siteCollection.GetCatalog(SPListTemplateType.WebPartCatalog)
                Dim galleryItems As SPListItemCollection = webPartGallery.Items()
                For Each galleryItem As SPListItem In galleryItems
                    If Me.NeedToCancelReportDataCollection2() = True Then siteCollection.Dispose() : Exit Sub
                    ' Because the flag is declared inside the loop, it starts False for every
                    ' item, so the progress message is posted for each matching file.
                    Dim bMainTitleCheck As Boolean = False
                    ' `EndsWith` is case-sensitive here, so a file named "X.DWP" is not reported.
                    If galleryItem.File.Name.EndsWith(".dwp") Or galleryItem.File.Name.EndsWith(".webpart") Then

                        Dim webPartRow As DataRow = Me._reportTable.NewRow
                        webPartRow.Item("Web Url") = currentWeb.Url
                        webPartRow.Item("Web Title") = currentWeb.Title
                        webPartRow.Item("Parent Folder") = galleryItem.File.ParentFolder.ToString
                        webPartRow.Item("Web Part Title") = GetLocalizedText(galleryItem.File.Title, LCID)
                        webPartRow.Item("Web Part Name") = galleryItem.File.Name
                        ' A user field value such as "12;#Jane" becomes "Jane", the text after the
                        ' first '#'. With no '#', `InStr` gives 0 and `Mid` keeps the whole
                        ' string.
                        webPartRow.Item("Author") = Mid(galleryItem("Created By").ToString, InStr(galleryItem("Created By").ToString, "#") + 1)
                        ' File times are converted from UTC to the web's regional time zone.
                        webPartRow.Item("Created Date") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(galleryItem.File.TimeCreated)
                        webPartRow.Item("Last Modified By") = Mid(galleryItem("Modified By").ToString, InStr(galleryItem("Modified By").ToString, "#") + 1)
                        webPartRow.Item("Last Modified Date") = currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(galleryItem.File.TimeLastModified)
                        ' The byte length becomes KB rounded to two places, then is formatted and
                        ' parsed back: 2560 bytes gives 2.5, "2.50", then 2.5.
                        webPartRow.Item("Size (in KB)") = CDbl(Format(Math.Round((galleryItem.File.Length / 1024), 2), "#.00"))
                        Me._reportTable.Rows.Add(webPartRow)
                        If Not (webPartRow Is Nothing) Then
                            webPartRow = Nothing
                        End If
                        ' Each row is saved at once and the table is cleared, so `_reportTable`
                        ' never holds more than one web part row.
                        Me._reportAdapter.Update(Me._reportTable)
                        Me._reportTable.Rows.Clear()
                        If bMainTitleCheck = False Then
                            Call UpdateProgressStatus2("Retrieving Web Parts information for '" & IIf(Not (currentWeb.Title = ""), currentWeb.Title, currentWeb.Url) & "'", 0)
                            bMainTitleCheck = True
                        End If
                    End If
                Next
                siteCollection.Dispose()
                siteCollection = Nothing

                ' The "Web Parts Utilization" report covers only the given web; every other web
                ' part report walks the subwebs.
                If Not (Me._reportName = "Web Parts Utilization") Then

                    If Me._reportScope = 2 Or Me._reportScope = 1 Then

                        Dim subWebs As SPWebCollection = currentWeb.GetSubwebsForCurrentUser
                        For Each subWeb As SPWeb In subWebs
                            If Me.NeedToCancelReportDataCollection2() = True Then subWeb.Dispose() : Exit Sub
                            Me.CheckSitePermission2(subWeb)
                            Me.WriteSiteWebPartsInfoIntoDB(subWeb)
                            subWeb.Dispose()
                        Next
                        subWebs = Nothing

                    End If

                End If

            End If

        End If

        ' A full garbage collection is forced on every call, including each recursive call for a
        ' subweb.
        System.GC.Collect()

        Exit Sub
L0:
        ' The web URL is logged with the error before execution resumes at the next statement.
        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPartsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & currentWeb.Url)

        Resume Next
    End Sub


    ''' <summary>
    ''' Entry point for the web pages report, walking webs in the same way as
    ''' `GetSiteVisitorsInformation`. At scope 1 it also sets `_totalCount` from `CountWebs`, and it
    ''' writes only root webs through `WriteWebPagesInfo`.
    ''' </summary>
    Private Sub GetWebPagesInformation()
        On Error GoTo L0

        Dim currentWeb As SPWeb = Nothing

        Call UpdateProgressStatus2("Retrieving details for '" + Me._siteUrl + "'", 0)

        If Me._reportScope = 1 Then

            Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(Me._siteUrl))

            If Not (webApplication Is Nothing) Then

                ' `_totalCount` is set only at scope 1; other scopes leave it unchanged.
                Me._totalCount = CountWebs(webApplication)

                Dim siteCollections As SPSiteCollection = webApplication.Sites

                For Each siteCollection As SPSite In siteCollections

                    Dim allWebs As SPWebCollection = siteCollection.AllWebs

                    ' Each web is disposed as soon as it is done, and each site
                    ' collection once all its webs are done.
                    For Each currentWeb In allWebs

                        ' On cancellation, both the current web and its site collection are
                        ' disposed before the method returns.
                        If Me.NeedToCancelReportDataCollection2() = True Then currentWeb.Dispose() : siteCollection.Dispose() : Exit Sub
                        Me.CheckSitePermission2(currentWeb)
                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If currentWeb.IsRootWeb Then Me.WriteWebPagesInfo(currentWeb)

                        currentWeb.Dispose()


                    Next

                    allWebs = Nothing

                    siteCollection.Dispose()


                Next

                siteCollections = Nothing

                webApplication = Nothing

            End If

        Else

            ' These objects are local to this branch. Under `Resume Next`, their `Dispose` calls
            ' still run after a failure in `WriteWebPagesInfo`.
            Dim site As SPSite = New SPSite(Me._siteUrl)

            currentWeb = site.OpenWeb

            Me.CheckSitePermission2(currentWeb)
            Me.WriteWebPagesInfo(currentWeb)

            currentWeb.Dispose()

            site.Dispose()

        End If

        Exit Sub
L0:
        ' `_siteUrl` is logged when no web has been assigned yet, which covers a failed lookup or
        ' a failed site open.
        Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebPagesInformation()", Err.Number & vbTab & Err.Description & vbTab & If(currentWeb Is Nothing, Me._siteUrl, currentWeb.Url))

        Resume Next
    End Sub

End Class
