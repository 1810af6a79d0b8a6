' Builds SharePoint site reports of page hits, web part gallery entries and web pages, and writes
' them to database tables through the shared _reportTable and _reportAdapter. Each writer adds one
' row to _reportTable, sends it with _reportAdapter.Update and then clears the table, so the table
' holds at most one pending row between writes. _reportScope picks the reach: 1 walks a whole web
' application, or for IIS-based hits the URLs listed in the task's URL table, and 2 walks a site
' and its subwebs. Errors are logged through ErrorLog.ActiveErrorLogWriter and the work carries
' on, and IsCancelled is polled inside loops so a run can stop early.
Imports System.IO
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.Office.Application.Logging
Imports OALogging = Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Common

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter
    ''' <summary>
    ''' Chooses the query that TransferSiteHitsSummary runs. When False, hits are grouped per web.
    ''' When True, the rows of SiteUsageTempTable are copied as they stand.
    ''' </summary>
    Private NoHitsRecorded As Boolean

#Region "Write Site Based Hits Summary Information To Database Table"
    ''' <summary>
    ''' Write Site hits Summary Information to Database Table
    ''' </summary>
    ''' <param name="myWeb">SPWeb</param>
    Private Sub WriteSiteHitsSummary(ByVal myWeb As SPWeb)
        ' Picks the hit source. With IISLogBasedUsageReport set, IIS log hits are summarised per
        ' web through WriteHitsSummaryFromIisLog, and _reportScope decides which webs. Otherwise
        ' WriteHitsSummaryFromUsage reads the usage data of myWeb alone.
        Try
            LogStatus("Working on '" + _targetUrl + "'", 0)

            If IISLogBasedUsageReport Then
                If _reportScope = 1 Then
                    Try
                        Dim rowCount As Integer
                        Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(AppDatabaseName, False, "", "")
                            ' Table names carry the TaskTableName suffix, so each task reads its
                            ' own tables. A count of zero means no listed web is opened, and scope
                            ' 1 writes nothing.
                            Using countCommand As New SqlCommand("select count([ttotal]) from UsageSiteHitsTable" & TaskTableName & "", connection)
                                rowCount = CInt(countCommand.ExecuteScalar())
                            End Using

                            If rowCount > 0 Then
                                ' The column order must stay URL, id, AbsoluteUrl, because the
                                ' loop reads the absolute URL by ordinal 2. Ordering by ID
                                ' descending handles the most recently numbered URLs first.
                                Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & TaskTableName & "]  order by ID desc", connection)
                                    Using reader As SqlDataReader = cmd.ExecuteReader()
                                        While reader.Read()
                                            Dim strWebUrl As String = String.Empty
                                            Try
                                                ' Leaving the loop on cancel still runs the Using
                                                ' blocks, which close the reader and the connection.
                                                If IsCancelled() Then
                                                    Exit While
                                                End If
                                                ' strWebUrl is declared before the Try so the Catch
                                                ' can log which URL failed. It is still empty if the
                                                ' read itself threw.
                                                strWebUrl = reader.GetString(2)

                                                ' Each listed web is opened and disposed within its
                                                ' own iteration. A URL that cannot be opened is
                                                ' logged, and the next row is read.
                                                Using objSite As SPSite = New SPSite(strWebUrl)
                                                    Using objWeb As SPWeb = objSite.OpenWeb()
                                                        WriteHitsSummaryFromIisLog(objWeb)
                                                    End Using
                                                End Using
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Processing usage page hits for every web", strWebUrl, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                        End Using

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                ElseIf _reportScope = 2 Then
                    Try
                        ' Reverse works in place on the shared list, so the list keeps the
                        ' reversed order after this method. URLs are handled from the end of the
                        ' list back to its start.
                        ListOfUrlToCalculateData.Reverse()
                        For Each strWebURL As String In ListOfUrlToCalculateData
                            Try
                                If IsCancelled() Then
                                    Exit For
                                End If
                                Using oSite As SPSite = New SPSite(strWebURL)
                                    Using oWeb As SPWeb = oSite.OpenWeb()
                                        WriteHitsSummaryFromIisLog(oWeb)
                                    End Using
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf _reportScope = 3 Then
                    ' Scope 3 summarises only the web that was passed in. With IIS logs on, any
                    ' other scope value writes nothing.
                    WriteHitsSummaryFromIisLog(myWeb)
                End If
            Else
                WriteHitsSummaryFromUsage(myWeb)

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB()", ex.Message & vbTab & myWeb.Url)
        End Try
    End Sub
#End Region

#Region "Transfer Data To SiteHit SummaryTable"


    ''' <summary>
    ''' 'Transfer Data To SiteHit SummaryTable
    ''' </summary>
    Private Sub TransferSiteHitsSummary()
        ' With Resume Next in the handler, a failing statement is logged and execution goes on at
        ' the following statement, so one bad row does not stop the remaining rows.
        On Error GoTo ErrorHandler
        Dim dtResult As DataTable
        Dim rows As DataRowCollection

        If NoHitsRecorded = False Then
            ' A sums each web's totals and takes its latest Recent Day, B sums Recent Day Hits per
            ' day, and the join keeps B's group for A's latest day. Example: web rows (day 1,
            ' recent 5, total 10) and (day 2, recent 3, total 20) give Total Hits 30, Recent Day 2
            ' and Recent Day Hits 3.
            dtResult = Pelvera.PELMEDOR.Data.OpenQuery("SELECT  A.[Web URL], A.[Web Title], A.[Total Hits], A.[Last 31 day hits],   A.[Recent Day], B.[Recent Day Hits]  FROM (  SELECT   [Web URL], [Web Title], Sum([Total Hits]) As [Total Hits],   Sum([Last 31 day hits]) as [Last 31 day hits], Max([Recent Day]) as [Recent Day]  FROM SiteUsageTempTable" & TaskTableName & " GROUP BY [Web URL], [Web Title]  ) A, (  SELECT   [Web URL], [Web Title], [Recent Day], Sum([Recent Day Hits]) As [Recent Day Hits]  FROM SiteUsageTempTable" & TaskTableName & " GROUP BY [Web URL], [Web Title], [Recent Day]  HAVING [Recent Day] = Max([Recent Day])  ) B  WHERE A.[Web URL] = B.[Web URL]  AND A.[Web Title] = B.[Web Title]  AND A.[Recent Day] = B.[Recent Day]", DbConnection, "", False)
        Else
            ' The raw table must carry the same six column names that the copy loop below reads.
            dtResult = Pelvera.PELMEDOR.Data.OpenQuery("Select * from SiteUsageTempTable", DbConnection, "", False)
        End If
        ' OpenQuery can give Nothing, and in that case no row is written.
        If Not dtResult Is Nothing Then

            rows = dtResult.Rows

            ' Each result row is copied into a fresh _reportTable row, so the names used here must
            ' match the schema behind _reportAdapter.
            For Each row As DataRow In rows
                Dim Oroww As DataRow = _reportTable.NewRow()
                Oroww("Web Title") = row("Web Title")
                Oroww("Web URl") = row("Web URL")
                Oroww("Total Hits") = row("Total Hits")
                Oroww("Last 31 day hits") = row("Last 31 day hits")
                Oroww("Recent Day") = row("Recent Day")
                Oroww("Recent Day Hits") = row("Recent Day Hits")
                _reportTable.Rows.Add(Oroww)

                If Not Oroww Is Nothing Then
                    Oroww = Nothing
                End If
                ' Update sends the single added row, and Clear empties the table so the next
                ' Update sends only the next row.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
            Next
            dtResult = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "TransferDataToSiteHitsSummaryTable()", Err.Number & vbTab & Err.Description)
        ' Resumes after the statement that failed. For example, if Update throws, Clear still runs
        ' and the loop continues.
        Resume Next
    End Sub
#End Region

#Region " Write Site Web Parts info into Database"

    ''' <summary>
    ''' Get the Web Parts Information 
    ''' </summary>
    Private Sub GetWebPartsInformation2()
        ' Scope 1 walks every site collection of the web application that holds _targetUrl. Any
        ' other scope opens _targetUrl directly. Every web gets CheckSitePermissions, but rows are
        ' written only from root webs or the target web.
        On Error GoTo ErrorHandler
        LogStatus("Working on '" + _targetUrl + "'", 0)
        ' Declared at method level so the error handler can log the current web, with
        ' GetWebUrlForLog falling back to _targetUrl while it is Nothing.
        Dim objWeb As SPWeb
        If _reportScope = 1 Then
            ' If no web application is found for the URL, the Nothing check skips scope 1
            ' entirely.
            Dim oWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not oWebApp Is Nothing Then
                Dim oSites As SPSiteCollection = oWebApp.Sites

                For Each oSite As SPSite In oSites
                    Dim oWebs As SPWebCollection = oSite.AllWebs()

                    For Each objWeb In oWebs
                        ' The current web and site are disposed here because Exit Sub skips the
                        ' disposals that follow the loop.
                        If IsCancelled() Then
                            objWeb.Dispose()
                            oSite.Dispose()
                            Exit Sub
                        End If

                        ' The permission check runs for every web in the collection, including
                        ' webs whose rows are not written in this loop.
                        CheckSitePermissions(objWeb)
                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If objWeb.IsRootWeb Then WriteSiteWebPartsInfo(objWeb)
                        ' Each web that AllWebs yields is disposed after use, which keeps only one
                        ' web open at a time.
                        objWeb.Dispose()
                    Next


                    oSite.Dispose()
                    oWebs = Nothing
                Next
                oSites = Nothing
                oWebApp = Nothing
            End If


        Else
            ' Used for any scope other than 1. For scope 2, WriteSiteWebPartsInfo then recurses
            ' into the subwebs itself.
            Dim objSite As SPSite = New SPSite(_targetUrl)
            objWeb = objSite.OpenWeb()
            CheckSitePermissions(objWeb)
            WriteSiteWebPartsInfo(objWeb)
            objWeb.Dispose()
            objSite.Dispose()

        End If

        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebPartsInformation()", Err.Number & vbTab & Err.Description & vbTab & GetWebUrlForLog(objWeb))
        ' Resumes after the failing statement, so a bad web is logged and the walk goes on.
        Resume Next


    End Sub

    ''' <summary>
    ''' Gets the localized web part title for the culture of the web.
    ''' </summary>
    ''' <param name="titleName">Title to localize</param>
    ''' <param name="culture">Culture of the correspondent web</param>
    ''' <returns>Localized title</returns>
    Private Function GetLocalizedTitle(ByVal titleName As String, Optional ByVal culture As UInteger = 0) As String
        ' An empty or Nothing title returns an empty string without calling SharePoint.
        Dim returnTitleName As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(titleName) Then
                ' Set first so that, if localization throws, the Catch still returns the original
                ' title.
                returnTitleName = titleName

                ' titleName is passed both as the string to resolve and as the default resource
                ' file, with culture as the language. A title that resolves to nothing in
                ' particular comes back unchanged.
                returnTitleName = SPUtility.GetLocalizedString(titleName, titleName, culture)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetLocalizedString", ex.Message)

        End Try
        Return returnTitleName
    End Function
    ''' <summary>
    ''' Write Site web parts info into DB
    ''' </summary>
    ''' <param name="myWeb">SPWeb</param>
    Private Sub WriteSiteWebPartsInfo(ByVal myWeb As SPWeb)
        ' On any error the handler logs myWeb.Url and resumes at the next statement, so one bad
        ' gallery item does not end the web.
        On Error GoTo ErrorHandler
        If Not myWeb Is Nothing Then

            ' Only webs that CommonFunctions2.IsValidUrl accepts, given _includeHidden, are
            ' reported. A rejected web's subwebs are skipped too, because the recursion sits
            ' inside this If.
            Dim HTMLPageExists As Boolean = CommonFunctions2.IsValidUrl(myWeb.Url, _includeHidden, False, Nothing)
            If HTMLPageExists Then
                ' The web's UI culture LCID is passed to GetLocalizedTitle, so web part titles
                ' follow the web's language.
                Dim lcid As Integer = myWeb.UICulture.LCID

                ' GetCatalog on the SPSite returns the site collection's web part gallery. Every
                ' web in one collection therefore lists the same files, each row tagged with that
                ' web's URL and title.
                Dim objSite As SPSite = New SPSite(myWeb.Url.ToString())
                Dim oList As SPList = objSite.GetCatalog(SPListTemplateType.WebPartCatalog)
                Dim listItems As SPListItemCollection = oList.Items
                For Each listItem As SPListItem In listItems
                    Dim Heading As Boolean = False
                    If IsCancelled() Then
                        objSite.Dispose()
                        Exit Sub
                    End If

                    ' Only gallery files ending in .dwp or .webpart become rows. Other files in
                    ' the gallery are passed over.
                    If listItem.File.Name.EndsWith(".dwp") Or listItem.File.Name.EndsWith(".webpart") Then
                        Dim oRow As DataRow = _reportTable.NewRow()
                        oRow("Web Url") = myWeb.Url
                        oRow("Web Title") = myWeb.Title
                        oRow("Parent Folder") = listItem.File.ParentFolder.ToString()
                        oRow("Web Part Title") = GetLocalizedTitle(listItem.File.Title, CUInt(lcid))
                        oRow("Web Part Name") = listItem.File.Name
                        ' The user field text is cut after the first "#". For "12;#Some User",
                        ' InStr gives 4 and Mid from 5 yields "Some User". With no "#", InStr
                        ' gives 0 and the whole text is kept.
                        oRow("Author") = Mid(listItem("Created By").ToString, InStr(listItem("Created By").ToString, "#") + 1)
                        ' The file's stored times are converted from UTC into the web's regional
                        ' time zone.
                        oRow("Created Date") = myWeb.RegionalSettings.TimeZone.UTCToLocalTime(listItem.File.TimeCreated)
                        oRow("Last Modified By") = Mid(listItem("Modified By").ToString, InStr(listItem("Modified By").ToString, "#") + 1)
                        oRow("Last Modified Date") = myWeb.RegionalSettings.TimeZone.UTCToLocalTime(listItem.File.TimeLastModified)
                        ' Converts bytes to kilobytes at two decimal places. Example: 1536 bytes
                        ' gives 1.5, Format gives "1.50", and CDbl stores 1.5.
                        oRow("Size (in KB)") = CDbl(Format(Math.Round((listItem.File.Length / 1024), 2), "#.00"))
                        _reportTable.Rows.Add(oRow)
                        If Not oRow Is Nothing Then
                            oRow = Nothing
                        End If
                        ' As in TransferSiteHitsSummary, each row is written at once and the table
                        ' is emptied.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        If Not Heading Then
                            LogStatus("Retrieving Web Parts information for '" & IIf(Not myWeb.Title.ToString() = "", myWeb.Title, myWeb.Url) & "'", 0)
                            Heading = True
                        End If
                    End If

                Next
                ' The site is disposed before the subweb walk, so each level of recursion holds no
                ' gallery site open.
                objSite.Dispose()
                objSite = Nothing

                ' For the "Web Parts Utilization" report, only the given web is listed and its
                ' subwebs are not visited.
                If Not _reportName = "Web Parts Utilization" Then

                    ' For scopes 1 and 2, recursion goes depth-first through the subwebs that the
                    ' current user can see. Each subweb gets a permission check and the same
                    ' writing, so one root call covers its whole tree.
                    If _reportScope = 2 Or _reportScope = 1 Then
                        Dim oWebs As SPWebCollection = myWeb.GetSubwebsForCurrentUser()

                        For Each objWeb As SPWeb In oWebs
                            If IsCancelled() Then
                                ' Exit Sub leaves only this level. Each caller level checks
                                ' IsCancelled again before it goes on.
                                Exit Sub
                            End If
                            CheckSitePermissions(objWeb)
                            WriteSiteWebPartsInfo(objWeb)
                            objWeb.Dispose()
                        Next
                        oWebs = Nothing

                    End If
                End If
            End If
        End If

        Exit Sub
ErrorHandler:
        ' Logs the failing web's URL and resumes at the next statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteWebPartsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & myWeb.Url)
        Resume Next
    End Sub

#End Region

#Region "Get Web Pages Information"

    ''' <summary>
    ''' Get Web Pages Info
    ''' </summary>
    Private Sub GetWebPagesInformation2()
        ' Follows the same walk as GetWebPartsInformation2, but writes through WriteWebPagesInfo.
        ' In scope 1 only root webs are written, and any other scope handles _targetUrl alone.
        On Error GoTo ErrorHandler
        LogStatus("Retrieving details for '" + _targetUrl + "'", 0)
        ' Kept at method level so the handler can name the web that was being processed when the
        ' error came.
        Dim objWeb As SPWeb
        If _reportScope = 1 Then
            Dim oWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not oWebApp Is Nothing Then

                Dim oSites As SPSiteCollection = oWebApp.Sites
                For Each oSite As SPSite In oSites

                    Dim oWebs As SPWebCollection = oSite.AllWebs()

                    For Each objWeb In oWebs
                        ' Disposes the web and the site before leaving, because the disposals
                        ' after the loop are skipped on this path.
                        If IsCancelled() Then
                            objWeb.Dispose()
                            oSite.Dispose()
                            Exit Sub
                        End If

                        CheckSitePermissions(objWeb)

                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If objWeb.IsRootWeb Then WriteWebPagesInfo(objWeb)
                        objWeb.Dispose()
                    Next
                    ' Each site collection is released once its webs are done, so one is open at a
                    ' time.
                    oSite.Dispose()
                Next

                oWebApp = Nothing
            End If

        Else


            ' The site and web opened for _targetUrl are disposed only on this normal path.
            Dim objSite As SPSite = New SPSite(_targetUrl)
            objWeb = objSite.OpenWeb()
            CheckSitePermissions(objWeb)
            WriteWebPagesInfo(objWeb)
            objWeb.Dispose()
            objSite.Dispose()


        End If

        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebPagesInformation()", Err.Number & vbTab & Err.Description & vbTab & GetWebUrlForLog(objWeb))

        ' Resumes after the failing statement, so the walk continues past a bad web.
        Resume Next
    End Sub

#End Region

    ''' <summary>
    ''' Initialize the Catalogs
    ''' </summary>
    ''' <param name="iWeb">SPWeb</param>
    ''' <param name="oList">SPList</param>
    Private Function GetCatalogHashtable(ByRef iWeb As SPWeb, ByRef oList As SPList) As System.Collections.Hashtable
        ' Keys 1 to 37 map to fixed list template types, and callers look catalogs up by these
        ' numbers. Hashtable.Add throws on a duplicate key, so each number must stay unique. The
        ' ByRef oList is always Nothing on return. A failing GetCatalog (a type that is no catalog)
        ' leaves its key Nothing.
        On Error Resume Next
        Dim listOfCatalogs As System.Collections.Hashtable
        listOfCatalogs = New System.Collections.Hashtable()
        ' If this first call throws, key 1 stores whatever oList held on entry, because under
        ' Resume Next the assignment never happens.
        oList = iWeb.GetCatalog(SPListTemplateType.AdminTasks)
        listOfCatalogs.Add(1, oList)
        ' Clearing oList after each Add means a later failing GetCatalog stores Nothing rather
        ' than the catalog of the step before.
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Agenda)
        listOfCatalogs.Add(2, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Announcements)
        listOfCatalogs.Add(3, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Categories)
        listOfCatalogs.Add(4, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Comments)
        listOfCatalogs.Add(5, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Contacts)
        listOfCatalogs.Add(6, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.CustomGrid)
        listOfCatalogs.Add(7, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.DataConnectionLibrary)
        listOfCatalogs.Add(8, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.DataSources)
        listOfCatalogs.Add(9, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Decision)
        listOfCatalogs.Add(10, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.DiscussionBoard)
        listOfCatalogs.Add(11, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.DocumentLibrary)
        listOfCatalogs.Add(12, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Events)
        listOfCatalogs.Add(13, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.GanttTasks)
        listOfCatalogs.Add(14, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.GenericList)
        listOfCatalogs.Add(15, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.HomePageLibrary)
        listOfCatalogs.Add(16, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.InvalidType)
        listOfCatalogs.Add(17, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.IssueTracking)
        listOfCatalogs.Add(18, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Links)
        listOfCatalogs.Add(19, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.ListTemplateCatalog)
        listOfCatalogs.Add(20, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.MasterPageCatalog)
        listOfCatalogs.Add(21, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.MeetingObjective)
        listOfCatalogs.Add(22, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Meetings)
        listOfCatalogs.Add(23, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.MeetingUser)
        listOfCatalogs.Add(24, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.NoCodeWorkflows)
        listOfCatalogs.Add(25, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.PictureLibrary)
        listOfCatalogs.Add(26, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Posts)
        listOfCatalogs.Add(27, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Survey)
        listOfCatalogs.Add(28, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.Tasks)
        listOfCatalogs.Add(29, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.ThingsToBring)
        listOfCatalogs.Add(30, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.UserInformation)
        listOfCatalogs.Add(31, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.WebPageLibrary)
        listOfCatalogs.Add(32, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.WebPartCatalog)
        listOfCatalogs.Add(33, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.WebTemplateCatalog)
        listOfCatalogs.Add(34, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.WorkflowHistory)
        listOfCatalogs.Add(35, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.WorkflowProcess)
        listOfCatalogs.Add(36, oList)
        oList = Nothing

        oList = iWeb.GetCatalog(SPListTemplateType.XMLForm)
        listOfCatalogs.Add(37, oList)
        oList = Nothing
        ' Because each Add uses a distinct integer key, the table holds all 37 keys, with Nothing
        ' for any catalog that failed.
        Return listOfCatalogs
    End Function

    ''' <summary>
    ''' Gives the URL used in error logs, falling back to _targetUrl when the failure came before a
    ''' web was opened.
    ''' </summary>
    Private Function GetWebUrlForLog(ByVal web As SPWeb) As String
        If web Is Nothing Then
            Return _targetUrl
        End If
        Return web.Url
    End Function

End Class
