' Collects per-page web part data and recycle-bin summaries for the site usage report.
' WriteWebPagesInfo works in two steps. First it reads a web's .aspx rows and all Webparts size
' rows with direct SQL against every content database of the web's web application, using
' PopulateContentDbRecords with the BuildWebIdFilter condition. Then it opens each page's shared
' web part manager and writes one row per web part, or one row per page that has none, through the
' shared _reportTable and _reportAdapter, before recursing into subwebs.
' GetRecycleBinSummaryInformation walks either a whole web application or the single web at
' _siteUrl. Both poll NeedToCancelReportDataCollection2 and log the failures they catch.
Option Explicit On
Option Strict Off

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports System.Web.UI.WebControls.WebParts
Imports Microsoft.SharePoint.WebPartPages

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Keys 1 to 37 follow the order of the GetCatalog calls below. A failing GetCatalog (a type
    ''' that is no catalog) leaves its key Nothing. On return, the caller's objList is Nothing.
    ''' </summary>
    Private Function GetListCatalogs(ByRef site As SPWeb, ByRef objList As SPList) As Hashtable
        ' With Resume Next, a throwing GetCatalog skips only its own assignment and the following
        ' Add still runs. The table therefore ends with 37 keys even when site is Nothing.
        On Error Resume Next

        Dim objLibraryCatalogHashTable As New Hashtable

        objList = site.GetCatalog(SPListTemplateType.AdminTasks)
        objLibraryCatalogHashTable.Add(1, objList)
        ' Clearing objList after each Add matters: a later failing call leaves objList as Nothing
        ' rather than the previous catalog, so that catalog is not stored a second time under the
        ' new key.
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Agenda)
        objLibraryCatalogHashTable.Add(2, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Announcements)
        objLibraryCatalogHashTable.Add(3, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Categories)
        objLibraryCatalogHashTable.Add(4, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Comments)
        objLibraryCatalogHashTable.Add(5, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Contacts)
        objLibraryCatalogHashTable.Add(6, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.CustomGrid)
        objLibraryCatalogHashTable.Add(7, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.DataConnectionLibrary)
        objLibraryCatalogHashTable.Add(8, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.DataSources)
        objLibraryCatalogHashTable.Add(9, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Decision)
        objLibraryCatalogHashTable.Add(10, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.DiscussionBoard)
        objLibraryCatalogHashTable.Add(11, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.DocumentLibrary)
        objLibraryCatalogHashTable.Add(12, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Events)
        objLibraryCatalogHashTable.Add(13, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.GanttTasks)
        objLibraryCatalogHashTable.Add(14, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.GenericList)
        objLibraryCatalogHashTable.Add(15, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.HomePageLibrary)
        objLibraryCatalogHashTable.Add(16, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.InvalidType)
        objLibraryCatalogHashTable.Add(17, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.IssueTracking)
        objLibraryCatalogHashTable.Add(18, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Links)
        objLibraryCatalogHashTable.Add(19, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.ListTemplateCatalog)
        objLibraryCatalogHashTable.Add(20, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.MasterPageCatalog)
        objLibraryCatalogHashTable.Add(21, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.MeetingObjective)
        objLibraryCatalogHashTable.Add(22, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Meetings)
        objLibraryCatalogHashTable.Add(23, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.MeetingUser)
        objLibraryCatalogHashTable.Add(24, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.NoCodeWorkflows)
        objLibraryCatalogHashTable.Add(25, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.PictureLibrary)
        objLibraryCatalogHashTable.Add(26, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Posts)
        objLibraryCatalogHashTable.Add(27, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Survey)
        objLibraryCatalogHashTable.Add(28, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.Tasks)
        objLibraryCatalogHashTable.Add(29, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.ThingsToBring)
        objLibraryCatalogHashTable.Add(30, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.UserInformation)
        objLibraryCatalogHashTable.Add(31, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.WebPageLibrary)
        objLibraryCatalogHashTable.Add(32, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.WebPartCatalog)
        objLibraryCatalogHashTable.Add(33, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.WebTemplateCatalog)
        objLibraryCatalogHashTable.Add(34, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.WorkflowHistory)
        objLibraryCatalogHashTable.Add(35, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.WorkflowProcess)
        objLibraryCatalogHashTable.Add(36, objList)
        objList = Nothing

        objList = site.GetCatalog(SPListTemplateType.XMLForm)
        objLibraryCatalogHashTable.Add(37, objList)
        objList = Nothing

        Return objLibraryCatalogHashTable

    End Function

    ''' <summary>
    ''' Writes report rows for every .aspx page of the web, saving each row to the store as soon as
    ''' it is built, and then repeats for subwebs when the scope allows. A cancellation request
    ''' returns at once, which also skips the subweb recursion. Errors are caught and logged at four
    ''' levels: per web part, per page, per content-database table, and for the whole call.
    ''' </summary>
    Private Sub WriteWebPagesInfo(ByVal site As SPWeb)
        Try
            ' The web is processed only when it is not Nothing and both URL checks pass. Because
            ' the two checks are joined with And rather than AndAlso, both of them always run.
            If (Not site Is Nothing) AndAlso (CommonFunctions2.IsValidWeb2(site.Url) And CommonFunctions2.IsValidUrl(site.Url, _isScheduledTask, False, Nothing)) Then
                Dim objList As SPList = Nothing
                Dim spCatalogTables As New DataSet
                Dim spCatalogContentDBTables As New DataSet
                Dim spCatalogContentDBTable As New DataTable
                Dim webpageUrl As String = ""
                Dim webpageTitle As String = ""

                Dim objSPLimitedWebPartManager As SPLimitedWebPartManager
                Dim objSPLimitedWebPartCollection As SPLimitedWebPartCollection
                Dim bRetrieveMsg As Boolean
                Dim row As DataRow
                Dim newRow As DataRow
                Dim directory As String
                Dim leafName As String
                ' Web Part and web part size information

                Dim webPartUtilization_TotalSizeRows() As DataRow
                Dim webPartUtilization_Key As String
                Dim webPartUtilization_TotalSize As Integer

                ' The first call returns one table of page rows per content database. The second
                ' returns the unfiltered tp_size/tp_id rows from each database's Webparts table.
                ' Merging those size rows into one table lets a storage key be found with a single
                ' Select, whichever database it came from.
                spCatalogTables = PopulateContentDbRecords(site)
                spCatalogContentDBTables = PopulateContentDbRecords(site, True)
                If Not spCatalogContentDBTables Is Nothing Then
                    For Each contentDBTable As DataTable In spCatalogContentDBTables.Tables
                        spCatalogContentDBTable.Merge(contentDBTable)
                    Next
                End If

                ' Following block fetches DB contents from Sharepoint

                If Not spCatalogTables Is Nothing And spCatalogTables.Tables.Count > 0 Then
                    For Each spCatalogTable As DataTable In spCatalogTables.Tables
                        If Not spCatalogTable Is Nothing And spCatalogTable.Rows.Count > 0 Then
                            ' libTitle is used only in the table-level error log, to show which
                            ' table was being read when the failure happened.
                            Dim libTitle As String = spCatalogTable.TableName
                            Try
                                For Each row In spCatalogTable.Rows

                                    ' The cancellation check runs before each page. Return leaves
                                    ' the whole Sub, so no subwebs are visited either.
                                    If NeedToCancelReportDataCollection2() Then
                                        Return
                                    End If
                                    ' The server-relative URL is built from the two columns. For
                                    ' example, DirName "sites/hr/Pages" with LeafName "Home.aspx"
                                    ' gives "/sites/hr/Pages/Home.aspx", and an empty DirName
                                    ' gives "/Home.aspx".
                                    directory = CType(row("DirName"), String)
                                    leafName = CType(row("LeafName"), String)
                                    webpageTitle = String.Empty

                                    If String.IsNullOrEmpty(directory) Then
                                        webpageUrl = String.Format("/{0}", leafName)
                                    Else
                                        webpageUrl = String.Format("/{0}/{1}", directory, leafName)
                                    End If


                                    ' The title keeps the text before the last ".aspx", so
                                    ' "Home.aspx" becomes "Home". An exception here, or in the two
                                    ' manager lines below, is outside the per-page Try. It goes to
                                    ' the table-level Catch instead, which ends the remaining rows
                                    ' of that table.
                                    webpageTitle = leafName.Substring(0, leafName.LastIndexOf(".aspx"))

                                    ' Shared scope means the collection holds the web parts of the
                                    ' shared page view, without any user's personal changes.
                                    objSPLimitedWebPartManager = site.GetLimitedWebPartManager(webpageUrl, PersonalizationScope.Shared)
                                    objSPLimitedWebPartCollection = objSPLimitedWebPartManager.WebParts

                                    ' A failure from here on is logged with the web URL, and the
                                    ' loop moves on to the next page row.
                                    Try
                                        ' bRetrieveMsg is reset for each page, so the progress
                                        ' message below is posted once per page that produces at
                                        ' least one row.
                                        bRetrieveMsg = False
                                        If Not objSPLimitedWebPartManager Is Nothing Then
                                            ' A page with web parts produces one row per part. The
                                            ' Else branch writes a single row with an empty Web
                                            ' Part Title.
                                            If objSPLimitedWebPartCollection.Count <> 0 Then

                                                For Each webpart As Object In objSPLimitedWebPartCollection

                                                    Try
                                                        If NeedToCancelReportDataCollection2() Then
                                                            Exit Sub
                                                        End If

                                                        newRow = _reportTable.NewRow

                                                        newRow("Web URL") = site.Url
                                                        newRow("Web Title") = site.Title
                                                        newRow("Web Page Title") = webpageTitle
                                                        newRow("Web Page Url") = webpageUrl
                                                        newRow("Author") = row("SetupPathUser")
                                                        ' TimeCreated and TimeLastModified are stored in
                                                        ' UTC, and each is converted into the web's regional
                                                        ' time zone before display.
                                                        newRow("Created On") = site.RegionalSettings.TimeZone.UTCToLocalTime(CDate(row("TimeCreated")))
                                                        newRow("Last Modified") = site.RegionalSettings.TimeZone.UTCToLocalTime(CDate(row("TimeLastModified")))
                                                        ' Size is in bytes. It is divided by 1024, rounded
                                                        ' to two places, formatted with "#.00" and parsed
                                                        ' back to a Double. For example, 1536 gives 1.5 and
                                                        ' 2048 gives 2.00, which parses to 2.
                                                        newRow("Page Size (in KB)") = CType(Format(Math.Round(row("Size") / 1024, 2), "#.00"), Double)

                                                        If Not webpart Is Nothing Then

                                                            Dim sWebPartTitle As String = String.Empty

                                                            Try
                                                                ' webpart is typed Object, so Title, and Dispose
                                                                ' further down, are resolved late-bound under Option
                                                                ' Strict Off.
                                                                sWebPartTitle = webpart.Title
                                                                newRow("Web Part Title") = sWebPartTitle
                                                                ' The storage key of each part is matched as text
                                                                ' against tp_id in the merged Webparts rows. Only
                                                                ' the first matching row supplies tp_size.
                                                                webPartUtilization_Key = objSPLimitedWebPartManager.GetStorageKey(webpart).ToString()
                                                                webPartUtilization_TotalSizeRows = spCatalogContentDBTable.Select("[tp_id] = '" + webPartUtilization_Key + "'")
                                                                webPartUtilization_TotalSize = 0
                                                                If Not webPartUtilization_TotalSizeRows Is Nothing And webPartUtilization_TotalSizeRows.Length > 0 Then
                                                                    webPartUtilization_TotalSize = CType(webPartUtilization_TotalSizeRows(0)("tp_size"), Integer)
                                                                    ' The total size is the page size plus the part's
                                                                    ' tp_size. For example, a 3072-byte page with a
                                                                    ' tp_size of 1024 gives 4096 / 1024, which is 4.00
                                                                    ' KB.
                                                                    newRow("Total Size (in KB)") = CType(Format(Math.Round((row("Size") + webPartUtilization_TotalSize) / 1024, 2), "#.00"), Double)
                                                                    webPartUtilization_TotalSize = 0
                                                                    webPartUtilization_TotalSizeRows = Nothing
                                                                Else
                                                                    ' When no Webparts row matches, Total Size falls
                                                                    ' back to the page size alone.
                                                                    newRow("Total Size (in KB)") = CType(Format(Math.Round(row("Size") / 1024, 2), "#.00"), Double)
                                                                End If
                                                            Catch ex As Exception
                                                                ' This failure is logged, but the row is still added
                                                                ' below. That row may lack Web Part Title or Total
                                                                ' Size, depending on which statement threw.
                                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()-if webpart exist - webpart not nothing" + _reportName, webpart.Title, ex.Message)
                                                            End Try

                                                        Else
                                                            ' A Nothing entry in the collection still produces a
                                                            ' row, with Total Size equal to the page size and an
                                                            ' empty Web Part Title.
                                                            newRow("Total Size (in KB)") = CType(Format(Math.Round(row("Size") / 1024, 2), "#.00"), Double)
                                                            newRow("Web Part Title") = String.Empty
                                                        End If
                                                        ' Each row is added, written through
                                                        ' _reportAdapter.Update and then cleared.
                                                        ' _reportTable therefore holds at most one row at a
                                                        ' time, and every Update sends only the newest row.
                                                        _reportTable.Rows.Add(newRow)
                                                        If Not newRow Is Nothing Then
                                                            newRow = Nothing
                                                        End If

                                                        _reportAdapter.Update(_reportTable)
                                                        _reportTable.Rows.Clear()
                                                        If bRetrieveMsg = False Then
                                                            UpdateProgressStatus2("Retrieving Web Pages information for '" & IIf(site.Title <> "", site.Title, site.Url) & "'", 0)
                                                            bRetrieveMsg = True

                                                        End If

                                                        ' The part is disposed only after its row has been
                                                        ' saved. If an earlier statement in this block
                                                        ' throws, the Catch below is reached instead and
                                                        ' this line is skipped.
                                                        webpart.Dispose()
                                                    Catch ex As Exception
                                                        ' A failure on one web part is logged with the web
                                                        ' URL, and the loop continues with the next part on
                                                        ' the same page.
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()-webpage doesnot exist- webpart " + _reportName, ex.Message & vbTab & site.Url)
                                                    End Try
                                                Next
                                            Else
                                                ' This is the branch for a page whose collection is
                                                ' empty. Its row has the same columns as the
                                                ' per-part rows, and Total Size equals Page Size
                                                ' because no web part size is added.
                                                If NeedToCancelReportDataCollection2() Then
                                                    Exit Sub
                                                End If
                                                newRow = _reportTable.NewRow

                                                newRow("Web URL") = site.Url
                                                newRow("Web Title") = site.Title
                                                newRow("Web Page Title") = webpageTitle
                                                newRow("Web Page Url") = webpageUrl
                                                newRow("Author") = row("SetupPathUser")
                                                newRow("Created On") = site.RegionalSettings.TimeZone.UTCToLocalTime(CDate(row("TimeCreated")))
                                                newRow("Last Modified") = site.RegionalSettings.TimeZone.UTCToLocalTime(CDate(row("TimeLastModified")))
                                                newRow("Page Size (in KB)") = CType(Format(Math.Round(row("Size") / 1024, 2), "#.00"), Double)
                                                newRow("Total Size (in KB)") = CType(Format(Math.Round(row("Size") / 1024, 2), "#.00"), Double)
                                                newRow("Web Part Title") = String.Empty
                                                _reportTable.Rows.Add(newRow)
                                                If Not newRow Is Nothing Then
                                                    newRow = Nothing
                                                End If

                                                _reportAdapter.Update(_reportTable)
                                                _reportTable.Rows.Clear()
                                                If bRetrieveMsg = False Then
                                                    UpdateProgressStatus2("Retrieving Web Pages information for '" & IIf(site.Title <> "", site.Title, site.Url) & "'", 0)
                                                    bRetrieveMsg = True
                                                End If

                                            End If
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()- webpage doesnot exist  - " + _reportName, ex.Message & vbTab & site.Url)
                                    End Try
                                Next
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB()- webpage doesnot exist  - " + _reportName, ex.Message, libTitle, webpageUrl, site.Url)
                            End Try
                        End If
                    Next
                    spCatalogTables = Nothing
                End If


                ' Subwebs are visited only for report scopes 1 and 2, and never for the "Web Parts
                ' Utilization" report. GetSubwebsForCurrentUser returns only the subwebs the
                ' running account can access.
                If Not _reportName = "Web Parts Utilization" AndAlso (_reportScope = 2 Or _reportScope = 1) Then
                    Dim siteCollection As SPWebCollection
                    siteCollection = site.GetSubwebsForCurrentUser()

                    For Each subsite As SPWeb In siteCollection
                        If NeedToCancelReportDataCollection2() Then
                            Exit Sub
                        End If

                        ' The permission check runs before the recursive call, so every subweb is
                        ' checked before any of its pages are read.
                        Call CheckSitePermission2(subsite)
                        Call WriteWebPagesInfo(subsite)
                        ' Each subweb is disposed only after its whole subtree has been processed,
                        ' because the recursive call opens and disposes the nested webs itself.
                        subsite.Dispose()

                    Next
                    siteCollection = Nothing
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPagesInfoIntoDB() - " + _reportName, Err.Number & vbTab & ex.Message & vbTab & site.Url)
        End Try

    End Sub

    ''' <summary>
    ''' Queries every content database of the web's web application with plain SQL. When wpFlag is
    ''' False it returns the distinct .aspx rows from AllDocs for this web's WebID. When wpFlag is
    ''' True it returns every tp_size/tp_id row from Webparts, with no web filter. Only non-empty
    ''' results are added, one DataTable per database, so the DataSet may contain zero tables, but
    ''' it is never Nothing.
    ''' </summary>
    Private Function PopulateContentDbRecords(ByVal site As SPWeb, Optional ByVal wpFlag As Boolean = False) As DataSet

        Dim adapter As SqlClient.SqlDataAdapter
        Dim strDBConnection As String

        Dim webIdFilter As String = ""
        Dim contentDbQuery As String = ""

        Dim spDataSet As New DataSet

        Dim spDataTable As New DataTable

        Dim cn As SqlClient.SqlConnection

        adapter = Nothing
        cn = Nothing

        Dim spWebApp As SPWebApplication = Nothing
        strDBConnection = ""
        Try
            spWebApp = site.Site.WebApplication

            If wpFlag = True Then
                contentDbQuery = "Select tp_size,tp_id from Webparts "
            Else
                ' The WebID condition is built once and reused for every content database.
                webIdFilter = BuildWebIdFilter(site)
                contentDbQuery = "Select distinct DirName,LeafName,TimeCreated,TimeLastModified,Size,SetupPathUser from AllDocs where Extension='aspx' and (" & webIdFilter & ")"
            End If

            If spWebApp.ContentDatabases.Count > 0 Then
                ' An exception anywhere in this loop jumps to the single Catch after it. The
                ' remaining content databases are then not queried, and the partly filled DataSet
                ' is still returned.
                For Each adb As SPContentDatabase In spWebApp.ContentDatabases
                    strDBConnection = CType(adb, SPDatabase).DatabaseConnectionString
                    cn = New SqlClient.SqlConnection(strDBConnection)
                    cn.Open()

                    If Not cn Is Nothing And cn.State = ConnectionState.Open Then
                        ' The page query is skipped when the filter is empty, which happens when
                        ' the site is Nothing or its ID could not be read. An empty filter would
                        ' otherwise produce the invalid condition "and ()".
                        Dim bValue As Boolean = False
                        If wpFlag = True Then
                            bValue = True
                        Else
                            bValue = Not String.IsNullOrEmpty(webIdFilter)
                        End If

                        If bValue = True Then
                            adapter = New SqlClient.SqlDataAdapter(contentDbQuery, cn)
                            ' A new DataTable is created for each database because a DataTable can
                            ' belong to only one DataSet, and adding the same instance twice would
                            ' throw.
                            spDataTable = New DataTable()
                            adapter.Fill(spDataTable)
                            If Not spDataTable Is Nothing And spDataTable.Rows.Count > 0 Then
                                spDataSet.Tables.Add(spDataTable)
                            End If

                        End If

                    End If
                    'Connection Close
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn = Nothing
                    End If

                    ' Setting the local references to Nothing does not remove a table already
                    ' added to spDataSet. The returned DataSet keeps those tables.
                    If Not spDataTable Is Nothing Then
                        spDataTable = Nothing
                    End If

                    If Not adapter Is Nothing Then
                        adapter = Nothing
                    End If
                    strDBConnection = ""
                Next

            End If
            contentDbQuery = ""
            webIdFilter = ""
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "PopulateContentDBRecords()", Err.Number & vbTab & Err.Description)
        End Try

        Return spDataSet

    End Function

    ''' <summary>
    ''' Returns "WebID='&lt;guid&gt;'" for the given web, or an empty string when site is Nothing or
    ''' its ID cannot be read. PopulateContentDbRecords wraps the result in parentheses inside the
    ''' AllDocs query.
    ''' </summary>
    Private Function BuildWebIdFilter(ByVal site As SPWeb) As String
        BuildWebIdFilter = ""
        On Error GoTo ExceptionGen

        If Not site Is Nothing Then
            BuildWebIdFilter = " WebID='" & site.ID.ToString & "'"
            ' Trim removes the leading space added on the line above, so the caller receives the
            ' bare condition.
            BuildWebIdFilter = Trim(BuildWebIdFilter)
        End If


        Exit Function
ExceptionGen:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteGUID()", Err.Number & vbTab & Err.Description)
        ' Execution resumes after the failing statement. If reading site.ID fails, Trim runs on
        ' the still-empty result, the function returns "", and the page query is skipped.
        Resume Next
    End Function

    ''' <summary>
    ''' Scope 1 takes the web application found from _siteUrl: it sets _totalCount, visits every web
    ''' of every site collection, checks permissions on each, and writes summaries only for root
    ''' webs. Any other scope opens the single web at _siteUrl and writes its summary.
    ''' </summary>
    Private Sub GetRecycleBinSummaryInformation()


        On Error GoTo ExceptionGen
        UpdateProgressStatus2(String.Concat("Retrieving details for '", _siteUrl, "'"), 0)
        Dim site As SPWeb = Nothing
        Dim colSites As SPSiteCollection
        Dim spSiteCollection As SPWebCollection
        Dim spSite As SPSite
        Dim spWebApp As Administration.SPWebApplication

        If _reportScope = 1 Then
            spWebApp = SPWebApplication.Lookup(New Uri(_siteUrl))

            If Not spWebApp Is Nothing Then
                ' _totalCount is set from CountWebs before the walk begins.
                _totalCount = CInt(CountWebs(spWebApp))
                colSites = spWebApp.Sites
                For Each spSite In colSites
                    spSiteCollection = spSite.AllWebs
                    ' After both loops end, site still refers to the last web visited. The cleanup
                    ' below closes and disposes that web.
                    For Each site In spSiteCollection
                        If NeedToCancelReportDataCollection2() Then
                            Return
                        End If
                        Call CheckSitePermission2(site)
                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If site.IsRootWeb Then Call WriteRecycleBinSummaryToDb(site)
                        ' The progress message is posted for every visited web, including the
                        ' non-root webs whose summaries are not written.
                        UpdateProgressStatus2("Retrieving Recycle Bin Summary information for '" & IIf(site.Title <> "", site.Title, site.Url) & "'", 0)
                    Next
                Next
                spWebApp = Nothing
            End If
        Else
            ' For any scope other than 1, only the web at _siteUrl is opened and summarised.
            site = New SPSite(_siteUrl).OpenWeb()
            Call CheckSitePermission2(site)
            ' The marquee notification is raised, with False, only when _marqueeText is set.
            If Not String.IsNullOrEmpty(_marqueeText) Then
                TaskRunnerEvents.OnTaskRunnerMarquee(False)
            End If
            Call WriteRecycleBinSummaryToDb(site)
            UpdateProgressStatus2("Retrieving Recycle Bin Summary information for '" & IIf(site.Title <> "", site.Title, site.Url) & "'", 0)
        End If
        If Not site Is Nothing Then
            site.Close()
            site.Dispose()
            site = Nothing
        End If
        Exit Sub

ExceptionGen:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetRecycleBinSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & If(site Is Nothing, _siteUrl, site.Url))
        ' After logging, Resume Next continues at the statement after the one that failed. One
        ' failing web does not stop the walk, and a failed Lookup leaves spWebApp Nothing, so the
        ' walk is skipped.
        Resume Next
    End Sub

End Class
