' Builds three SharePoint site reports from a target URL: a recycle bin summary, web part
' utilization and logon users read from IIS log files. The two report entry points either walk
' every web of every site collection in a web application (scope 1) or open the single web at the
' URL. In both cases they check permissions and pass each root web, or the single web, to a writer
' that fills the report tables. The web part writer refills per-scan pages and parts tables
' through the shared adapter and table fields, then joins parts to pages by title into the
' utilization table and recurses into subwebs. The IIS reader groups log directories by front-end
' server, counts the files for progress, then processes each file; every method logs an error and
' resumes at the next statement.
Imports System.IO
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Progress value sent to UpdateStatus during the web application walk, computed as processed
    ''' webs over EntryCount times 100; for example 3 of 12 webs gives 25.
    ''' </summary>
    Private mPercentage As Integer
    ''' <summary>
    ''' Reset to False at the start of each IIS log scan and set to True when a resolved log
    ''' directory does not exist or yields no file list.
    ''' </summary>
    Private HasMissingPaths As Boolean
    ''' <summary>
    ''' Holds the full path of the IIS log file being handed to ProcessIisLogs, and is emptied again
    ''' after each file.
    ''' </summary>
    Private CurrentLogFile As String

#Region "Recycle Bin Summary"
    ' <summary>
    ' Get the Recycle bin Summary Information
    ' </summary>
    ' <remarks>Returns void</remarks>
    Private Sub GetRecycleBinSummaryInformation2()
        ' Any failure jumps to ErrorHandler, which logs it and resumes at the following statement,
        ' so one failing web does not stop the walk of the others.
        On Error GoTo ErrorHandler
        UpdateStatus("Retrieving details for '" & _targetUrl & "'", 0)
        Dim mySPWeb As SPWeb = Nothing
        ' Scope 1 treats the target URL as a whole web application; any other scope opens the URL
        ' as a single site and web.
        If _reportScope = 1 Then
            Dim myWebApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(_targetUrl))
            If Not myWebApp Is Nothing Then
                ' The number of webs counted up front becomes the progress denominator for the
                ' loop below.
                EntryCount = CInt(CountSiteWebs(myWebApp))

                Dim SPWebcollection As SPSiteCollection = myWebApp.Sites
                For Each SiteCollection As SPSite In SPWebcollection
                    Dim SPWebCol As SPWebCollection = SiteCollection.AllWebs
                    For Each mySPWeb In SPWebCol
                        ' An abort request leaves the method at once, before the remaining webs
                        ' and the closing block are reached.
                        If SPCheckAbort() Then Exit Sub
                        CheckSitePermissions(mySPWeb)
                        ' The zero check keeps the division from running when no webs were
                        ' counted; the result is rounded into the Integer field.
                        If (EntryCount > 0) Then
                            _processedCount = _processedCount + 1
                            mPercentage = (_processedCount / EntryCount) * 100
                        Else
                            _processedCount = _processedCount + 0
                            mPercentage = 0
                        End If
                        ' The marquee is only touched when marquee text was supplied.
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            MarqueeRunner.OnTaskRunnerMarquee(False)
                        End If
                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If mySPWeb.IsRootWeb Then WriteRecycleBinSummaryToDb(mySPWeb)
                        ' IIf evaluates both branches, and the label shows the web's title or its
                        ' URL when the title is empty.
                        UpdateStatus("Retrieving Recycle Bin Summary information for '" & IIf(mySPWeb.Title.ToString <> "", mySPWeb.Title, mySPWeb.Url) & "'", mPercentage)
                    Next
                    ' Each site collection yielded by the Sites enumeration is disposed after all
                    ' of its webs have been visited.
                    SiteCollection.Dispose()
                Next
                SPWebcollection = Nothing
                myWebApp = Nothing
            End If
        Else
            ' The new SPSite is reachable only through the web's Site property, which is how it is
            ' disposed a few lines below.
            mySPWeb = New SPSite(_targetUrl).OpenWeb()
            CheckSitePermissions(mySPWeb)
            WriteRecycleBinSummaryToDb(mySPWeb)
            UpdateStatus("Retrieving Recycle Bin Summary information for '" & IIf(mySPWeb.Title.ToString <> "", mySPWeb.Title, mySPWeb.Url) & "'", mPercentage)
            mySPWeb.Site.Dispose()
        End If
        ' In scope 1 this closes the last web assigned by the inner loop; in the single-site
        ' branch it closes the web opened above.
        If Not mySPWeb Is Nothing Then
            mySPWeb.Close()
            mySPWeb.Dispose()
            mySPWeb = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' Logs the error number, description and current web URL, tab separated, then continues
        ' after the failing statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetRecycleBinSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & mySPWeb.Url)
        Resume Next
    End Sub

#End Region

#Region "WebPartsUtilization Report"

    ' <summary>
    ' Get the WebPart related information
    ' </summary>
    ' <remarks>Returns void</remarks>
    Private Sub GetWebPartsUtilizationInformation2()
        ' Same walk as the recycle bin summary, but with no web count, so every status update
        ' reports 0 percent.
        On Error GoTo ErrorHandler
        UpdateStatus("Retrieving details for '" & _targetUrl & "'", 0)
        Dim mySPWeb As SPWeb = Nothing
        If _reportScope = 1 Then
            Dim myWebApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(_targetUrl))
            If Not myWebApp Is Nothing Then
                Dim SPWebcollection As SPSiteCollection = myWebApp.Sites
                For Each SiteCollection As SPSite In SPWebcollection
                    Dim SPWebCol As SPWebCollection = SiteCollection.AllWebs
                    For Each mySPWeb In SPWebCol
                        ' An abort request returns immediately, leaving the rest of the site
                        ' collections unvisited.
                        If SPCheckAbort() Then Exit Sub
                        CheckSitePermissions(mySPWeb)
                        UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(mySPWeb.Title.ToString <> "", mySPWeb.Title, mySPWeb.Url) & "'", 0)
                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If mySPWeb.IsRootWeb Then WriteWebPartsUtilizationToDb(mySPWeb)
                    Next
                    ' Site collections are released one at a time as the outer loop advances.
                    SiteCollection.Dispose()
                Next
                SPWebcollection = Nothing
                myWebApp = Nothing
            End If
        Else
            ' Single-site scope writes only this web here; its subwebs are reached by the writer's
            ' own recursion when the scope is 2.
            mySPWeb = New SPSite(_targetUrl).OpenWeb()
            CheckSitePermissions(mySPWeb)
            UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(mySPWeb.Title.ToString <> "", mySPWeb.Title, mySPWeb.Url) & "'", 0)
            WriteWebPartsUtilizationToDb(mySPWeb)
            mySPWeb.Site.Dispose()
        End If
        If Not mySPWeb Is Nothing Then
            mySPWeb.Close()
            mySPWeb.Dispose()
            mySPWeb = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' Error logging here mirrors the recycle bin method, tagged with this report's method
        ' name.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebPartsUtilizationInformation()", Err.Number & vbTab & Err.Description & vbTab & mySPWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes WebPartsUtilization Information into Database
    ''' </summary>
    ''' <param name="web"></param>
    ''' <remarks></remarks>
    Private Sub WriteWebPartsUtilizationToDb(ByVal web As SPWeb)
        On Error GoTo ErrorHandler
        UpdateStatus("Working on '" & _targetUrl & "'", 0)
        If Not web Is Nothing Then
            ' Webs rejected by IsValidUrl, which is passed the hidden-inclusion setting, are
            ' skipped together with all of their subwebs.
            If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then
                Dim repoList As SPList = web.GetCatalog(SPListTemplateType.WebPartCatalog)
                Dim dtWebPartsUtilization As New DataTable
                Dim dtWebPagesTable As New DataTable
                Dim dtWebPartsTable As New DataTable
                ' The shared report table and adapter are cleared here and rebuilt before each of
                ' the two writer calls below.
                If Not _reportTable Is Nothing Then
                    _reportTable = Nothing
                End If
                If Not _reportAdapter Is Nothing Then
                    _reportAdapter = Nothing
                End If
                If Not DbConnection Is Nothing Then
                    ' The pages and parts tables are only rebuilt when the connection is open; the
                    ' utilization step further down runs whenever a connection object exists.
                    If DbConnection.State = ConnectionState.Open Then
                        'Delete the contents of WebpagesTable(scanname) before populating it.
                        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete From WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName, DbConnection, "")
                        _reportAdapter = New SqlClient.SqlDataAdapter("SELECT * FROM WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName, DbConnection)
                        ' SqlCommandBuilder derives the INSERT statement from the single-table
                        ' SELECT, so rows added to _reportTable can be pushed back through
                        ' _reportAdapter.
                        Dim sqlCmdBuilder As New SqlClient.SqlCommandBuilder(_reportAdapter)
                        _reportAdapter.InsertCommand = sqlCmdBuilder.GetInsertCommand
                        _reportTable = New DataTable
                        ' Fill runs right after the delete, so it brings in the table's schema
                        ' with no rows.
                        _reportAdapter.Fill(_reportTable)
                        If Not _reportTable Is Nothing Then
                            WriteWebPagesInfo(web)
                        End If
                        If Not _reportTable Is Nothing Then
                            _reportTable = Nothing
                        End If
                        sqlCmdBuilder = Nothing
                        If Not _reportAdapter Is Nothing Then
                            _reportAdapter = Nothing
                        End If

                        'Delete the contents of WebpartsTable(scanname) before populating it.
                        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete From WebPartsTable" & Pelvera.PELMEDOR.Common.TaskTableName, DbConnection, "")
                        ' The parts table is rebuilt with the same delete, adapter, builder and
                        ' fill sequence as the pages table.
                        _reportAdapter = New SqlClient.SqlDataAdapter("SELECT * FROM WebPartsTable" & Pelvera.PELMEDOR.Common.TaskTableName, DbConnection)
                        Dim sqlCmdBuilder1 As New SqlClient.SqlCommandBuilder(_reportAdapter)
                        _reportAdapter.InsertCommand = sqlCmdBuilder1.GetInsertCommand
                        _reportTable = New DataTable
                        _reportAdapter.Fill(_reportTable)
                        If Not _reportTable Is Nothing Then
                            WriteSiteWebPartsInfo(web)
                        End If

                        If Not _reportTable Is Nothing Then
                            _reportTable = Nothing
                        End If
                        sqlCmdBuilder1 = Nothing
                        If Not _reportAdapter Is Nothing Then
                            _reportAdapter = Nothing
                        End If
                    End If

                    ' This adapter targets the utilization table, and its generated INSERT sends
                    ' the joined rows below to the database.
                    Dim sdaWebPageTable As New SqlClient.SqlDataAdapter("SELECT * FROM WebPartsUtilizationTable" & Pelvera.PELMEDOR.Common.TaskTableName, DbConnection)
                    Dim scbWebpagestable As New SqlClient.SqlCommandBuilder(sdaWebPageTable)
                    sdaWebPageTable.InsertCommand = scbWebpagestable.GetInsertCommand()
                    ' Fill loads the utilization rows already written for earlier webs along with
                    ' the schema, so NewRow has the right columns.
                    sdaWebPageTable.Fill(dtWebPartsUtilization)

                    If Not dtWebPartsUtilization Is Nothing Then
                        'Get the respective web page urls and titles based on webparts title
                        dtWebPartsTable = Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM WebPartsTable" & Pelvera.PELMEDOR.Common.TaskTableName, DbConnection, "", False)
                        If Not dtWebPartsTable Is Nothing Then
                            If dtWebPartsTable.Rows.Count > 0 Then
                                Dim dr As DataRow
                                Dim wprow As DataRow
                                Dim wpdrow As DataRow
                                Dim wprows As DataRowCollection = dtWebPartsTable.Rows
                                For Each dr In wprows

                                    ' Each part gets one utilization row per page carrying a part
                                    ' with the same title, or a single row with empty page columns
                                    ' when no page matches. For example, a part found on two pages
                                    ' yields two rows, and a part found on none yields one.
                                    dtWebPagesTable = FindPagesByWebPartTitle(CStr(dr("Web Part Title")))
                                    If dtWebPagesTable.Rows.Count >= 1 Then
                                        Dim rows As DataRowCollection = dtWebPagesTable.Rows
                                        For Each wpdrow In rows
                                            wprow = dtWebPartsUtilization.NewRow
                                            wprow("Web Url") = dr("Web Url")
                                            wprow("Web Title") = dr("Web Title")
                                            wprow("Web Part Title") = dr("Web Part Title")
                                            wprow("Web Part Name") = dr("Web Part Name")
                                            wprow("Size (in KB)") = dr("Size (in KB)")
                                            wprow("Web Page Title") = wpdrow("Web Page Title")
                                            wprow("Web Page Url") = wpdrow("Web Page Url")
                                            dtWebPartsUtilization.Rows.Add(wprow)
                                            If Not wprow Is Nothing Then
                                                wprow = Nothing
                                            End If
                                            ' Update after each Add sends only rows still marked
                                            ' Added, since rows sent earlier have had their
                                            ' changes accepted.
                                            sdaWebPageTable.Update(dtWebPartsUtilization)
                                        Next
                                        If Not rows Is Nothing Then
                                            rows = Nothing
                                        End If
                                    Else
                                        ' Without a matching page, the page title and URL columns
                                        ' keep their default values.
                                        wprow = dtWebPartsUtilization.NewRow
                                        wprow("Web Url") = dr("Web Url")
                                        wprow("Web Title") = dr("Web Title")
                                        wprow("Web Part Title") = dr("Web Part Title")
                                        wprow("Web Part Name") = dr("Web Part Name")
                                        wprow("Size (in KB)") = dr("Size (in KB)")
                                        dtWebPartsUtilization.Rows.Add(wprow)
                                        If Not wprow Is Nothing Then
                                            wprow = Nothing
                                        End If
                                        sdaWebPageTable.Update(dtWebPartsUtilization)

                                    End If
                                    If Not dtWebPagesTable Is Nothing Then
                                        dtWebPagesTable = Nothing
                                    End If
                                Next
                                If Not wprows Is Nothing Then
                                    wprows = Nothing
                                End If
                            End If
                        End If

                    End If
                    If Not dtWebPartsUtilization Is Nothing Then
                        dtWebPartsUtilization = Nothing
                    End If
                    If Not dtWebPartsTable Is Nothing Then
                        dtWebPartsTable = Nothing
                    End If
                    If Not dtWebPagesTable Is Nothing Then
                        dtWebPagesTable = Nothing
                    End If
                    ' Scopes 1 and 2 recurse through every subweb visible to the current user.
                    ' Each level recurses again, so the whole tree below the given web is written.
                    If _reportScope = 2 Or _reportScope = 1 Then
                        Dim oSubWebs As SPWebCollection = web.GetSubwebsForCurrentUser
                        Dim oSubWeb As SPWeb
                        'retrieve all the webs
                        For Each oSubWeb In oSubWebs
                            ' An abort request stops the walk of the remaining subwebs at this
                            ' level.
                            If SPCheckAbort() Then Exit Sub
                            CheckSitePermissions(oSubWeb)
                            WriteWebPartsUtilizationToDb(oSubWeb)
                        Next
                    End If
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ' Logs with this web's URL and resumes, so a failure inside one part or page does not end
        ' the web.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteWebPartsUtilizationInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the page title and URL rows from the per-scan pages table whose part title equals
    ''' the given title.
    ''' </summary>
    Private Function FindPagesByWebPartTitle(ByVal WebPartTitle As String) As DataTable

        Dim dtWebpagesTable As DataTable
        ' Doubling single quotes keeps the title inside its SQL literal, so a title such as O'Neil
        ' is sent as O''Neil; both branches run the same query text.
        If WebPartTitle.Contains("'") Then
            WebPartTitle = WebPartTitle.Replace("'", "''")
            dtWebpagesTable = Pelvera.PELMEDOR.Data.OpenQuery("SELECT [Web Page Title] , [Web Page URL] FROM WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName & " WHERE [Web Part Title]= '" & WebPartTitle & "'", DbConnection, "", False)
        Else
            dtWebpagesTable = Pelvera.PELMEDOR.Data.OpenQuery("SELECT [Web Page Title] , [Web Page URL] FROM WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName & " WHERE [Web Part Title]= '" & WebPartTitle & "'", DbConnection, "", False)

        End If
        Return dtWebpagesTable

    End Function

#End Region

    ' Description	: Gets the user and logon information using IIS log files.
#Region "Site Logon Users Information Using IIS Log Files"

    ''' <summary>
    ''' Read the IIS log files based on the user inputs and process the records based on the scan information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetSiteLogonUsersFromIisLogs()
        ' The suffix is passed to LoadIisLogFilesPath and then forms the W3SVC folder name
        ' searched under each log directory.
        Dim LogFileSuffix As Long
        On Error GoTo ErrorHandler
        Dim sLogFilesUsed() As String
        Dim stLogfilePath As String
        Dim strIniFilePath As Object = Nothing
        Dim iisLogFilePath As String = ""
        Dim pctg As Integer = 0
        Dim ctr As Integer = 0
        Dim total As Integer = 0
        UpdateStatus("Retrieving " & _reportName & " information for '" & _targetUrl & "'", 0)
        ' Abort is checked only once, before any log file work starts.
        If SPCheckAbort() Then Exit Sub 'Does the approriates when the abort button is clicked.
        Dim objWebApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(_targetUrl))
        If Not objWebApp Is Nothing Then
            ' The zone found for the target URL selects which response URI of the web application
            ' is used to look up log paths.
            Dim SiteCol As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
            Dim TargetWebApp As String
            TargetWebApp = objWebApp.GetResponseUri(SiteCol).ToString
            Dim dtIISLogPath1 As New System.Data.DataTable("IISLogFilePathTable")
            CommonFunctions2.LoadIisLogFilesPath(TargetWebApp, dtIISLogPath1, LogFileSuffix)
            If dtIISLogPath1.Rows.Count > 0 Then
                ' pctg is still 0 at this point, so this status is always sent.
                If pctg < 1 Then
                    UpdateStatus("Retrieving IIS log files... ", 1)
                End If
                'Grouping the WebServer and the corresponding logfilepath
                Dim webServerLogFilePath As New System.Collections.Hashtable
                Dim iisLogFilePath1 As String = ""
                Dim webServer1 As String = ""
                ' Rows for the same front-end server are merged into one pipe-separated value. For
                ' example, server A with C:\Logs and then D:\Logs becomes "C:\Logs|D:\Logs".
                For Each dr1 As DataRow In dtIISLogPath1.Rows
                    webServer1 = dr1("Front-end Web Server")
                    iisLogFilePath1 = dr1("IIS log directory")
                    If webServerLogFilePath.ContainsKey(webServer1) Then
                        iisLogFilePath1 = webServerLogFilePath.Item(webServer1).ToString & "|" & iisLogFilePath1
                        webServerLogFilePath.Remove(webServer1)
                        webServerLogFilePath.Add(dr1("Front-end Web Server"), iisLogFilePath1)
                    Else
                        webServerLogFilePath.Add(dr1("Front-end Web Server"), iisLogFilePath1)
                    End If
                    webServer1 = "" : iisLogFilePath1 = ""
                Next dr1

                'initializing the list of missing log paths
                If NotExisitingLogFiles.Count > 0 Then
                    NotExisitingLogFiles.Clear()
                End If
                HasMissingPaths = False
                'Getting the total count of files present in the log file path of the WebServer
                total = CountIisLogFiles(webServerLogFilePath, LogFileSuffix)
                'reading the WebServers to read the corresponding log files
                For Each WebServerName As Object In webServerLogFilePath.Keys
                    ' The shared server name is set before that server's files are processed.
                    Pelvera.PELMEDOR.Common.SharePointWebServerName = ""
                    Pelvera.PELMEDOR.Common.SharePointWebServerName = WebServerName.ToString
                    'log files for each web server is spearated by a pipe based on the options selected by the user
                    Dim IISLogFIlesPath As String = webServerLogFilePath.Item(WebServerName).ToString
                    Dim dirList() As String = IISLogFIlesPath.Split("|"c)
                    ' Sorting makes the directories of each server process in a fixed order.
                    System.Array.Sort(dirList)
                    Dim processdDirList As New System.Collections.ArrayList
                    For iLoop As Integer = 0 To dirList.Length - 1
                        'reading the log files of the corresponding WebServer
                        iisLogFilePath = ""
                        Dim dir As String = dirList(iLoop)
                        ' The check is case-insensitive. With suffix 1, "C:\Logs" resolves to
                        ' "C:\Logs\W3SVC1", while "C:\Logs\W3SVC1" is used as it stands.
                        If LCase(dir).Contains(LCase("W3SVC" & LogFileSuffix)) Then
                            iisLogFilePath = dir
                        Else
                            iisLogFilePath = Path.Combine(dir, "W3SVC" & LogFileSuffix)
                        End If
                        ' Lower-cased paths are remembered per server, so two entries resolving to
                        ' the same folder are read only once.
                        If Not processdDirList.Contains(LCase(iisLogFilePath)) Then
                            If Directory.Exists(iisLogFilePath) Then
                                processdDirList.Add(LCase(iisLogFilePath))
                                ' Every file in the folder is taken, whatever its name or
                                ' extension.
                                sLogFilesUsed = Directory.GetFiles(iisLogFilePath)
                                'getting all the files from the Log folder based on the Virtual server id
                                If Not sLogFilesUsed Is Nothing Then
                                    Dim intLogFilesCount As Integer = 0
                                    intLogFilesCount = sLogFilesUsed.Length
                                    For Each LogFileNew As String In sLogFilesUsed
                                        ctr = ctr + 1
                                        CurrentLogFile = LogFileNew
                                        stLogfilePath = LogFileNew
                                        'reading the log file
                                        ProcessIisLogs(objWebApp, stLogfilePath, strIniFilePath, CInt(LogFileSuffix))
                                        ' With 20 files counted, the fifth processed file gives
                                        ' 25.
                                        pctg = (ctr / total) * 100
                                        CurrentLogFile = ""
                                    Next
                                    sLogFilesUsed = Nothing
                                Else
                                    HasMissingPaths = True
                                    SitesLogFiles.Add(iisLogFilePath)
                                End If
                            Else
                                ' A missing directory is logged under the list report category and
                                ' added once to the list of missing paths.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSiteLogonUsersInformationUsingIISLogFiles()", "The path specified " & iisLogFilePath & " does not exist.")
                                HasMissingPaths = True
                                'avoide duplicates
                                If Not NotExisitingLogFiles.Contains(iisLogFilePath) Then
                                    NotExisitingLogFiles.Add(iisLogFilePath)
                                End If
                            End If
                        End If
                    Next
                    processdDirList = Nothing
                    dirList = Nothing
                Next
                webServerLogFilePath = Nothing
            End If
            dtIISLogPath1 = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' Errors are logged without a path and execution resumes, so one unreadable log file does
        ' not end the scan.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSiteLogonUsersInformationUsingIISLogFiles()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Gets the count of log files present in the specified log file directory of all WebServers to find the average file retrieval time
    ''' </summary>
    ''' <param name="webServerLogFilePath"></param>
    ''' <param name="LogFileSuffix"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CountIisLogFiles(ByVal webServerLogFilePath As System.Collections.Hashtable, ByVal LogFileSuffix As Long) As Integer
        ' Resume Next in the handler skips any failing step, so a directory that cannot be read
        ' simply adds nothing to the total.
        On Error GoTo ErrorHandler
        Dim sLogFilesUsed() As String
        Dim TotalCount As Integer = 0
        Dim IISLogFilePath As String = ""
        For Each WebServerName1 As Object In webServerLogFilePath.Keys
            'log file for each web appn is located in a particular directory within the specified log file directory
            Dim IISLogFIlesPath As String = webServerLogFilePath.Item(WebServerName1).ToString
            Dim dirList() As String = IISLogFIlesPath.Split("|"c)
            System.Array.Sort(dirList)
            Dim processdDirList As New System.Collections.ArrayList
            For iLoop As Integer = 0 To dirList.Length - 1
                'reading the log files of the corresponding WebServer
                IISLogFilePath = ""
                Dim dir As String = dirList(iLoop)
                ' Resolves and de-duplicates directories exactly as GetSiteLogonUsersFromIisLogs
                ' does, so the total matches the files that method visits.
                If LCase(dir).Contains(LCase("W3SVC" & LogFileSuffix)) Then
                    IISLogFilePath = dir
                Else
                    IISLogFilePath = Path.Combine(dir, "W3SVC" & LogFileSuffix)
                End If
                If Not processdDirList.Contains(LCase(IISLogFilePath)) Then
                    If Directory.Exists(IISLogFilePath) Then
                        processdDirList.Add(LCase(IISLogFilePath))
                        sLogFilesUsed = Directory.GetFiles(IISLogFilePath)
                        If Not sLogFilesUsed Is Nothing Then
                            Dim Count As Integer = 0
                            Count = sLogFilesUsed.Length
                            TotalCount = TotalCount + Count
                            sLogFilesUsed = Nothing
                        End If
                    End If
                End If
            Next
            processdDirList = Nothing
            dirList = Nothing
        Next
        ' The result is 0 when none of the resolved directories exist.
        CountIisLogFiles = TotalCount
        Exit Function
ErrorHandler:
        Resume Next
    End Function

#End Region

End Class
