' Builds three kinds of SharePoint site usage data: a per-web recycle bin summary, a web part
' utilization listing that pairs each web part with the pages using it, and a pass over the IIS
' log files of the site's web application. The recycle bin and web part methods share _reportTable
' and _reportAdapter as a staging buffer. They write each row to SQL Server at once and recurse
' into sub-webs when _reportScope is 1 or 2. The log pass groups log folders by front-end server
' and counts files first so progress can be reported, then hands each file to CollectLogDetails,
' which sets up parser state before CollectLogFiles runs ProcessIisLogFile. The error handlers
' write to the error log and resume at the next statement, except in CountIisLogFiles, which
' resumes without logging.
Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Writes one summary row for a web's recycle bin through _reportAdapter, then, for scopes 1
    ''' and 2, does the same for each sub-web visible to the current user. It expects _reportTable
    ''' to carry the column names used below and _reportAdapter to have an insert command for that
    ''' table.
    ''' </summary>
    Private Sub WriteRecycleBinSummary(ByVal thatWeb As Microsoft.SharePoint.SPWeb)
        ' With Resume Next in the handler, a failing statement is logged and skipped, so a partly
        ' filled row can still be inserted.
        On Error GoTo ErrRoutine
        If Not thatWeb Is Nothing Then
            Dim webExist As Boolean = False
            ' A web whose URL fails this check is skipped together with its sub-webs, because the
            ' recursion sits inside this block.
            If CommonFunctions2.IsValidUrl(thatWeb.Url, _isScheduledTask, False, Nothing) = True Then
                Dim recycleItems As Microsoft.SharePoint.SPRecycleBinItemCollection
                recycleItems = thatWeb.RecycleBin()
                Dim itemSize As Double = 0
                ' Sizes are summed in bytes across every item in the collection.
                For Each rBinItem As Microsoft.SharePoint.SPRecycleBinItem In recycleItems
                    itemSize += rBinItem.Size
                Next
                Dim dataRow As DataRow = _reportTable.NewRow
                dataRow.Item("Web URL") = thatWeb.Url
                dataRow.Item("Web Title") = thatWeb.Title
                dataRow.Item("Number of Items") = recycleItems.Count
                If recycleItems.Count <> 0 Then
                    ' Item(0) supplies both the date and the name, so the row reports whichever
                    ' item the collection lists first; the deleted date is converted from UTC to
                    ' the web's regional time zone.
                    dataRow.Item("Last Item Deleted Date") = IIf(recycleItems.Count > 0, thatWeb.RegionalSettings.TimeZone.UTCToLocalTime(recycleItems.Item(0).DeletedDate), "")
                    dataRow.Item("Last Item Deleted By") = IIf(recycleItems.Count > 0, recycleItems.Item(0).DeletedByName, "")
                End If
                ' Bytes are turned into megabytes and rounded to three decimals through a format
                ' string; for example 1,572,864 bytes gives 1.5, formatted as "1.500" and read
                ' back as 1.5.
                dataRow.Item("Total Size (in MB)") = CDbl(Format(itemSize / 1048576, "#.000"))
                _reportTable.Rows.Add(dataRow)
                dataRow = Nothing
                ' Update inserts only rows in the Added state, and clearing the rows afterwards
                ' leaves the table empty for the next web, so each call sends one row.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                ' webExist is local and starts False on every call, so the progress message is
                ' posted once per web visited.
                If webExist = False Then
                    UpdateProgressStatus2("Retrieving Recycle Bin Summary information for '" & IIf(thatWeb.Title <> "", thatWeb.Title, thatWeb.Url) & "'", 0)
                    webExist = True
                End If
                ' Scope values 1 and 2 include sub-webs; any other value reports only the starting
                ' web.
                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim subWebs As Microsoft.SharePoint.SPWebCollection = thatWeb.GetSubwebsForCurrentUser
                    Dim subWeb As Microsoft.SharePoint.SPWeb
                    For Each subWeb In subWebs
                        ' On cancellation the current sub-web is disposed and this level returns;
                        ' the parent level's loop then disposes its own sub-web and checks the
                        ' cancel flag again before going on.
                        If NeedToCancelReportDataCollection2() = True Then subWeb.Dispose() : Exit Sub
                        CheckSitePermission2(subWeb)
                        WriteRecycleBinSummary(subWeb)
                        ' Each SPWeb taken from the collection is disposed once its branch of the
                        ' recursion finishes.
                        subWeb.Dispose()
                    Next
                    subWebs = Nothing
                End If
            End If
        End If
        Exit Sub
ErrRoutine:
        ' thatWeb.Url is appended so the log entry shows which web failed.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteRecycleBinSummaryInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & thatWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds web part utilization rows for a web and, for scopes 1 and 2, for each sub-web. Order
    ''' matters: WebPagesTable is emptied and refilled by WriteWebPagesInfo, then WebPartsTable by
    ''' WriteSiteWebPartsInfoIntoDB, and only then are the two joined into WebPartsUtilizationTable.
    ''' Because both staging tables are deleted on every call, they hold only the current web's
    ''' data, while the utilization table is not cleared here and grows across the recursion.
    ''' </summary>
    Private Sub WriteWebPartsUtilization(ByVal thatWeb As Microsoft.SharePoint.SPWeb)
        On Error GoTo ErrRoutine
        Dim webPartCatalog As Microsoft.SharePoint.SPList
        If Not thatWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(thatWeb.Url, _isScheduledTask, False, Nothing) = True Then
                webPartCatalog = thatWeb.GetCatalog(Microsoft.SharePoint.SPListTemplateType.WebPartCatalog)
                Dim consolidatedTable As New DataTable
                Dim webPartsTable As New DataTable
                Dim tempTable As New DataTable
                ' Any table and adapter left from another report are released first, since both
                ' shared fields are rebound below.
                If Not _reportTable Is Nothing Then _reportTable.Dispose() : _reportTable = Nothing
                If Not _reportAdapter Is Nothing Then _reportAdapter.Dispose() : _reportAdapter = Nothing
                If Not _dbConnection Is Nothing Then
                    ' The staging tables are rebuilt only when the connection is already open;
                    ' otherwise the join below runs against their current contents.
                    If _dbConnection.State = ConnectionState.Open Then
                        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete From WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection, "")
                        ' The command builder derives the insert command from this SELECT, and
                        ' Fill on the just-emptied table gives _reportTable the table's columns
                        ' for the writer method to fill.
                        _reportAdapter = New SqlClient.SqlDataAdapter("SELECT * FROM WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection)
                        Dim sqlCBuilder As New SqlClient.SqlCommandBuilder(_reportAdapter)
                        _reportAdapter.InsertCommand = sqlCBuilder.GetInsertCommand
                        _reportTable = New DataTable
                        _reportAdapter.Fill(_reportTable)
                        ' WriteWebPagesInfo is handed the web while _reportTable is bound to
                        ' WebPagesTable.
                        If Not _reportTable Is Nothing Then WriteWebPagesInfo(thatWeb)
                        If Not _reportTable Is Nothing Then _reportTable.Dispose() : _reportTable = Nothing
                        sqlCBuilder.Dispose()
                        sqlCBuilder = Nothing
                        If Not _reportAdapter Is Nothing Then _reportAdapter.Dispose() : _reportAdapter = Nothing
                        'consolidate unique webparts
                        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete From WebPartsTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection, "")
                        ' The same setup is repeated against WebPartsTable, which
                        ' WriteSiteWebPartsInfoIntoDB fills with the web parts to be matched.
                        _reportAdapter = New SqlClient.SqlDataAdapter("SELECT * FROM WebPartsTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection)
                        sqlCBuilder = New SqlClient.SqlCommandBuilder(_reportAdapter)
                        _reportAdapter.InsertCommand = sqlCBuilder.GetInsertCommand
                        _reportTable = New DataTable
                        _reportAdapter.Fill(_reportTable)
                        If Not _reportTable Is Nothing Then WriteSiteWebPartsInfoIntoDB(thatWeb)
                        If Not _reportTable Is Nothing Then _reportTable = Nothing
                        sqlCBuilder.Dispose()
                        sqlCBuilder = Nothing
                        If Not _reportAdapter Is Nothing Then _reportAdapter.Dispose() : _reportAdapter = Nothing
                    End If
                    ' consolidatedTable is loaded with the existing utilization rows; they arrive
                    ' as Unchanged, so Update does not insert them again.
                    Dim utilizationAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM WebPartsUtilizationTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection)
                    Dim utilizationCommandBuilder As New SqlClient.SqlCommandBuilder(utilizationAdapter)
                    utilizationAdapter.InsertCommand = utilizationCommandBuilder.GetInsertCommand
                    utilizationAdapter.Fill(consolidatedTable)
                    If Not consolidatedTable Is Nothing Then

                        ' The staged list of web parts is read back from the database and drives
                        ' the join.
                        webPartsTable = Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM WebPartsTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection, "", False)
                        Dim webExist As Boolean = False
                        If Not webPartsTable Is Nothing Then
                            If webPartsTable.Rows.Count > 0 Then
                                Dim webPartRows As DataRowCollection
                                Dim webPartRow As DataRow
                                Dim tempRows As DataRowCollection
                                Dim tempRow As DataRow
                                webPartRows = webPartsTable.Rows
                                For Each webPartRow In webPartRows
                                    ' Pages are matched by exact web part title, so two parts with
                                    ' the same title get the same page list.
                                    tempTable = GetWebPagesForWebPart(webPartRow("Web Part Title"))
                                    ' A part found on N pages produces N rows; e.g. a part on 3
                                    ' pages yields 3 rows with the same part columns and different
                                    ' page columns.
                                    If tempTable.Rows.Count >= 1 Then
                                        tempRows = tempTable.Rows
                                        For Each tempRow In tempRows
                                            ' Cancelling returns at once, skipping the remaining
                                            ' parts and every sub-web of this web.
                                            If NeedToCancelReportDataCollection2() = True Then Exit Sub
                                            Dim dataRow As DataRow = consolidatedTable.NewRow
                                            dataRow.Item("Web URL") = webPartRow("Web URL")
                                            dataRow.Item("Web Title") = webPartRow("Web Title")
                                            dataRow.Item("Web Part Title") = webPartRow("Web Part Title")
                                            dataRow.Item("Web Part Name") = webPartRow("Web Part Name")
                                            dataRow.Item("Size (in KB)") = webPartRow("Size (in KB)")
                                            dataRow.Item("Web Page Title") = tempRow("Web Page Title")
                                            dataRow.Item("Web Page Url") = tempRow("Web Page Url")
                                            consolidatedTable.Rows.Add(dataRow)
                                            dataRow = Nothing
                                            ' Update runs after every added row; each call accepts
                                            ' the rows it inserts, so only the newest row goes out
                                            ' each time.
                                            utilizationAdapter.Update(consolidatedTable)
                                        Next
                                        tempRows = Nothing
                                        If webExist = False Then
                                            UpdateProgressStatus2("Retrieving details for '" & thatWeb.Title & "'", 0)
                                            webExist = True
                                        End If
                                    Else
                                        ' A part with no matching page still gets one row, with
                                        ' the page columns left unset, so unused parts appear in
                                        ' the report.
                                        Dim unusedPartRow As DataRow = consolidatedTable.NewRow
                                        unusedPartRow.Item("Web URL") = webPartRow("Web URL")
                                        unusedPartRow.Item("Web Title") = webPartRow("Web Title")
                                        unusedPartRow.Item("Web Part Title") = webPartRow("Web Part Title")
                                        unusedPartRow.Item("Web Part Name") = webPartRow("Web Part Name")
                                        unusedPartRow.Item("Size (in KB)") = webPartRow("Size (in KB)")
                                        consolidatedTable.Rows.Add(unusedPartRow)
                                        unusedPartRow = Nothing
                                        utilizationAdapter.Update(consolidatedTable)
                                        If webExist = False Then
                                            UpdateProgressStatus2("Retrieving details for '" & thatWeb.Title & "'", 0)
                                            webExist = True
                                        End If
                                    End If
                                    ' The page table for this part is disposed before the next
                                    ' part fetches its own.
                                    If Not tempTable Is Nothing Then
                                        tempTable.Dispose()
                                        tempTable = Nothing
                                    End If
                                Next
                                webPartRows = Nothing
                            End If
                        End If
                    End If
                    ' Tables are disposed before recursing, so each level holds them only while
                    ' working on its own web.
                    If Not consolidatedTable Is Nothing Then consolidatedTable.Dispose() : consolidatedTable = Nothing
                    If Not webPartsTable Is Nothing Then webPartsTable.Dispose() : webPartsTable = Nothing
                    If Not tempTable Is Nothing Then tempTable.Dispose() : tempTable = Nothing
                    ' Sub-webs are processed after this web's rows are written, depth first.
                    If _reportScope = 2 Or _reportScope = 1 Then
                        Dim subWebs As Microsoft.SharePoint.SPWebCollection = thatWeb.GetSubwebsForCurrentUser
                        Dim subWeb As Microsoft.SharePoint.SPWeb
                        For Each subWeb In subWebs
                            If NeedToCancelReportDataCollection2() = True Then subWeb.Dispose() : Exit Sub
                            CheckSitePermission2(subWeb)
                            WriteWebPartsUtilization(subWeb)
                            subWeb.Dispose()
                        Next
                        subWebs = Nothing
                    End If
                End If
            End If
        End If
        Exit Sub
ErrRoutine:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteWebPartsUtilizationInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & thatWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the title and URL of each staged page containing a web part with the given title,
    ''' read from this task's WebPagesTable. Single quotes are doubled so the title fits inside the
    ''' SQL string literal; for example "Team's Chart" becomes "Team''s Chart". Both branches run
    ''' the same query and differ only in whether the replacement is made.
    ''' </summary>
    Private Function GetWebPagesForWebPart(ByVal wPartTitle As String) As DataTable
        If wPartTitle.Contains("'") Then
            wPartTitle = wPartTitle.Replace("'", "''")
            GetWebPagesForWebPart = Pelvera.PELMEDOR.Data.OpenQuery("SELECT [Web Page Title] , [Web Page URL] " & _
                                                 "FROM WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName & " WHERE [Web Part Title]= '" & wPartTitle & "'", _dbConnection, "", False)
        Else
            GetWebPagesForWebPart = Pelvera.PELMEDOR.Data.OpenQuery("SELECT [Web Page Title] , [Web Page URL] " & _
                                                  "FROM WebPagesTable" & Pelvera.PELMEDOR.Common.TaskTableName & " WHERE [Web Part Title]= '" & wPartTitle & "'", _dbConnection, "", False)
        End If
    End Function

    '****************************************************
    ' Collecting relevant details from IIS log files
    Private Sub GetSiteLogonUsersFromIisLogs()
        ' Finds the IIS log folders of the site's web application on each front-end server, then
        ' passes every file in the site instance's W3SVC folder to CollectLogDetails, tracking
        ' progress and missing or empty folders.
        On Error GoTo ErrRoutine
        Dim filePath As String = ""
        Dim fPaths() As String
        Dim logFiles() As String
        Dim logFile As String
        Dim webSiteID As Object = Nothing
        Dim fileTotal As Integer = 0
        Dim processedFileCount As Integer = 0
        Dim lpercent As Integer = 0
        Dim webSiteInstanceID As Long
        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & _siteUrl & "'", 0)
        If NeedToCancelReportDataCollection2() = True Then Exit Sub
        ' The web application and its zone are resolved from _siteUrl; the zone's response URI is
        ' what GetIisLogFilesPathFromXmlFile is given to locate the logs.
        Dim webApp As Microsoft.SharePoint.Administration.SPWebApplication = Microsoft.SharePoint.Administration.SPWebApplication.Lookup(New Uri(_siteUrl))
        Dim urlZone As Microsoft.SharePoint.Administration.SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
        If Not webApp Is Nothing Then
            Dim logsDirectoryPath As String = webApp.GetResponseUri(urlZone).ToString
            Dim iisLogfilestable As DataTable = New DataTable("IISLogFilePathTable")
            ' Each returned row pairs a front-end server with one log directory; webSiteInstanceID
            ' is handed to the same call and later names the W3SVC folder.
            CommonFunctions2.GetIisLogFilesPathFromXmlFile(logsDirectoryPath, iisLogfilestable, webSiteInstanceID)
            If iisLogfilestable.Rows.Count > 0 Then
                ' lpercent is still 0 here, so this message is posted with progress 1 before any
                ' file is read.
                If lpercent < 1 Then UpdateProgressStatus2("Retrieving IIS log files... ", 1)
                Dim logFoldersByServer As New Hashtable
                Dim servername As String = ""
                Dim serverlogpath As String = ""
                For Each iisLogFilepaths As DataRow In iisLogfilestable.Rows
                    servername = iisLogFilepaths("Front-end Web Server")
                    serverlogpath = iisLogFilepaths("IIS log directory")
                    ' Directories of one server are joined with "|" into a single entry; e.g. two
                    ' rows for server A with D:\Logs and E:\Logs leave A mapped to
                    ' "D:\Logs|E:\Logs". Removing and re-adding replaces the earlier value.
                    If logFoldersByServer.ContainsKey(servername) Then
                        serverlogpath = logFoldersByServer(servername).ToString & "|" & serverlogpath
                        logFoldersByServer.Remove(servername)
                        logFoldersByServer.Add(iisLogFilepaths("Front-end Web Server"), serverlogpath)
                    Else
                        logFoldersByServer.Add(iisLogFilepaths("Front-end Web Server"), serverlogpath)
                    End If
                    servername = ""
                    serverlogpath = ""
                Next
                ' _missingLogFolders collects folders that could not be found; it is cleared so each run
                ' reports only its own missing folders. _hasMissingPaths is reset here and set to True
                ' below whenever a folder is missing.
                If _missingLogFolders.Count > 0 Then _missingLogFolders.Clear()
                _hasMissingPaths = False
                ' The total is counted first with the same folder rules, giving the denominator
                ' for the percentage below.
                fileTotal = CountIisLogFiles(logFoldersByServer, webSiteInstanceID)
                For Each serverIP As Object In logFoldersByServer.Keys
                    ' The shared server name is set to the current key while its folders are
                    ' processed.
                    Pelvera.PELMEDOR.Common.SharePointWebServerName = ""
                    Pelvera.PELMEDOR.Common.SharePointWebServerName = serverIP.ToString
                    fPaths = logFoldersByServer(serverIP).ToString.Split("|")
                    ' Sorting orders one server's folders; with visitedFolders it keeps a folder
                    ' listed twice from being read twice.
                    Array.Sort(fPaths)
                    Dim visitedFolders As New ArrayList
                    For index As Integer = 0 To fPaths.Length - 1
                        filePath = ""
                        Dim key As String = fPaths(index)
                        ' A folder that already names the site's W3SVC folder is used as is;
                        ' otherwise that folder is appended. With instance 1, "D:\Logs" becomes
                        ' "D:\Logs\W3SVC1", while "D:\Logs\W3SVC1" stays unchanged; the test
                        ' ignores case.
                        If LCase(key).Contains(LCase("W3SVC" & webSiteInstanceID)) Then
                            filePath = key
                        Else
                            filePath = System.IO.Path.Combine(key, "W3SVC" & webSiteInstanceID)
                        End If
                        ' Lowercased paths are compared, so folders differing only in case are
                        ' read once per server; visitedFolders starts empty for each server.
                        If Not visitedFolders.Contains(LCase(filePath)) Then
                            If System.IO.Directory.Exists(filePath) Then
                                visitedFolders.Add(LCase(filePath))
                                logFiles = System.IO.Directory.GetFiles(filePath)
                                If logFiles.Length > 0 Then
                                    Dim logFileCount As Integer = 0
                                    logFileCount = logFiles.Length ' Get all files
                                    For Each fPath As String In logFiles
                                        processedFileCount += 1
                                        ' _currentLogFile names the file being processed and is
                                        ' reset to empty when it is done.
                                        _currentLogFile = fPath
                                        logFile = fPath
                                        CollectLogDetails(webApp, logFile, webSiteID, webSiteInstanceID)
                                        ' Progress is a whole percentage of all counted files;
                                        ' e.g. the 3rd of 12 files gives 25.
                                        lpercent = (processedFileCount / fileTotal) * 100
                                        _currentLogFile = ""
                                    Next
                                    logFiles = Nothing
                                Else
                                    ' An existing but empty folder also sets _hasMissingPaths, and
                                    ' is listed in _emptyLogFolders rather than
                                    ' _missingLogFolders.
                                    _hasMissingPaths = True
                                    _emptyLogFolders.Add(filePath)
                                End If
                            Else
                                ' A folder that does not exist is logged each time it comes up,
                                ' but added to _missingLogFolders only once.
                                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSiteLogonUsersInformationUsingIISLogFiles()", "The path specified " & filePath & " does not exist.")
                                _hasMissingPaths = True
                                If _missingLogFolders.Contains(filePath) = False Then
                                    _missingLogFolders.Add(filePath)
                                End If
                            End If
                        End If
                    Next
                    visitedFolders = Nothing
                    fPaths = Nothing
                Next
                logFoldersByServer = Nothing
            End If
            iisLogfilestable = Nothing
            webApp = Nothing
        End If
        Exit Sub
ErrRoutine:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSiteLogonUsersInformationUsingIISLogFiles()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Counts the files in each server's resolved W3SVC folders, using the same path building and
    ''' per-server de-duplication as GetSiteLogonUsersFromIisLogs, so both passes look at the same
    ''' folders. Folders that do not exist add nothing, and errors are skipped without logging.
    ''' </summary>
    Private Function CountIisLogFiles(ByVal logFoldersByServer As Hashtable, ByVal webSiteId As Long) As Integer
        On Error GoTo ErrRoutine
        Dim logFiles() As String
        Dim filePath As String = ""
        Dim totalfCount As Integer = 0
        Dim fPaths() As String
        For Each serverIP As Object In logFoldersByServer.Keys
            fPaths = logFoldersByServer(serverIP).ToString.Split("|")
            Array.Sort(fPaths)
            Dim visitedFolders As New ArrayList
            For index As Integer = 0 To fPaths.Length - 1
                filePath = ""
                Dim key As String = fPaths(index)
                If LCase(key).Contains(LCase("W3SVC" & webSiteId)) Then
                    filePath = key
                Else
                    filePath = System.IO.Path.Combine(key, "W3SVC" & webSiteId)
                End If
                If Not visitedFolders.Contains(LCase(filePath)) Then
                    If System.IO.Directory.Exists(filePath) Then
                        visitedFolders.Add(LCase(filePath))
                        logFiles = System.IO.Directory.GetFiles(filePath)
                        If Not logFiles Is Nothing Then
                            Dim logFileCount As Integer = 0
                            logFileCount = logFiles.Length ' Get all files
                            totalfCount += logFileCount
                            logFiles = Nothing
                        End If
                    End If
                End If
            Next
            visitedFolders = Nothing
            fPaths = Nothing
        Next
        CountIisLogFiles = totalfCount
        Exit Function
ErrRoutine:
        Resume Next
    End Function

    ''' <summary>
    ''' Prepares fresh state for one log file and passes it to CollectLogFiles: a new
    ''' IISLog.LogScriptingClass parser and a new Scripting.Dictionary COM object, both released
    ''' afterwards. _cancelRequested is set to True because CollectLogFiles stops its loop when that
    ''' field is False.
    ''' </summary>
    Private Sub CollectLogDetails(ByVal thatWebApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal logPath As String, ByVal webSiteID As Object, ByVal webSiteInstanceID As Integer)
        On Error GoTo ErrRoutine
        _logParser = New IISLog.LogScriptingClass
        _scriptingDictionary = CreateObject("Scripting.Dictionary")
        _cancelRequested = True
        CollectLogFiles(thatWebApplication, logPath, webSiteID, webSiteInstanceID)
        _logParser = Nothing
        _scriptingDictionary = Nothing
        Exit Sub
ErrRoutine:

        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectLogDetails()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' A path naming an existing file is processed directly; any other path is treated as a folder
    ''' and each *.Log file in it is processed in turn. Paths from GetSiteLogonUsersFromIisLogs come
    ''' from Directory.GetFiles, so they take the file branch when the file still exists.
    ''' </summary>
    Private Sub CollectLogFiles(ByVal thatWebApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal logPath As String, ByVal webSiteID As Object, ByVal webSiteInstanceID As Integer)
        On Error GoTo ErrRoutine
        Dim filenames() As String
        If System.IO.File.Exists(logPath) = True Then
            ProcessIisLogFile(thatWebApplication, logPath, webSiteID, webSiteInstanceID)
        Else
            filenames = System.IO.Directory.GetFiles(logPath, "*.Log")
            Dim file As String
            For Each file In filenames
                ProcessIisLogFile(thatWebApplication, file, webSiteID, webSiteInstanceID)
                ' Checked after each file, so the file in progress finishes before the loop stops.
                If _cancelRequested = False Then Exit Sub
            Next

        End If
        Exit Sub
ErrRoutine:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetLogFiles()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub


End Class
