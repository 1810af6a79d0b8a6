' Builds two SharePoint site reports: a logon report read from IIS W3C log files, and a first and
' last activity report read from each web's change log. For logons, ProcessIisLogs puts an IIS log
' reader COM object into the shared _logReader field, and ProcessLogPath hands one file, or each
' *.Log file in a folder, to ProcessLogFile. ProcessLogFile keeps status 200 records inside the
' report date window and passes each one through ProcessSiteLogons to WriteLogonRecord, which adds
' a row for every web in scope that has a list matching the requested path. For activity,
' ProcessSiteActivity and ProcessWebActivity walk the webs, CollectUserMaps builds user lookups,
' and RecordFirstAndLastActivity pages through the change log and writes one row per web. Both
' reports write through the _reportTable and _reportAdapter fields, which are used here as already
' prepared, and most methods log an error and then resume at the next statement.
Imports System.Web
Imports System.Data.SqlClient
Imports System.IO
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Partial Public Class SiteReportGenerator

#Region "Variables"

    ''' <summary>
    ''' Progress value passed to NotifyMessage after each web's activity row is written.
    ''' </summary>
    Private _webPercent As Integer
    ''' <summary>
    ''' Day window for the "last N days" option. It is reloaded from Common.ReportDays only when
    ''' hidden items are excluded and the date range has changed; otherwise it keeps its earlier
    ''' value.
    ''' </summary>
    Private DaysBack As Integer
    ''' <summary>
    ''' Late-bound IIS log reader shared by ProcessIisLogs and ProcessLogFile, so it exists only
    ''' while ProcessIisLogs is running.
    ''' </summary>
    Private _logReader As Object
    Private _scriptDictionary As Object
    ''' <summary>
    ''' Checked between files and between records so a run can stop early. In this file it is only
    ''' ever set to True.
    ''' </summary>
    Private _isRunning As Boolean

#End Region

#Region "SiteLogonUsersInformationReport"

#Region "Log File Analysis - To Get the User Logons"

    ''' <summary>
    ''' Sets up the shared reader state, runs the whole log scan, then clears the state. Because of
    ''' Resume Next, a failed CreateObject is logged and the scan still goes ahead.
    ''' </summary>
    Private Sub ProcessIisLogs(ByVal objWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal strLogFilePath As String, ByVal strFrontEndWebServer As Object, ByVal nWebSiteNumber As Integer)
        On Error GoTo errHandler

        Dim objIISLog As Object
        objIISLog = CreateObject("MSWC.IISLog")
        _logReader = objIISLog
        _scriptDictionary = CreateObject("Scripting.Dictionary")
        _isRunning = True
        ' Must run after _logReader is assigned, because ProcessLogFile reads through that field
        ' and not through a parameter.
        ProcessLogPath(objWebApp, strLogFilePath, strFrontEndWebServer, nWebSiteNumber)
        _logReader = Nothing
        _scriptDictionary = Nothing
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectLogDetails()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Accepts either a single log file or a folder. In a folder, only files matching *.Log are
    ''' read, and the loop stops as soon as _isRunning is False.
    ''' </summary>
    Private Sub ProcessLogPath(ByVal objWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal strLogFilePath As String, ByVal strFrontEndWebServer As Object, ByVal nWebSiteNumber As Integer)
        On Error GoTo errHandler

        Dim fileNames() As String
        Dim fileName As String

        ' A path that is not an existing file is treated as a directory, so a path that does not
        ' exist fails in GetFiles and is logged by the handler.
        If System.IO.File.Exists(strLogFilePath) Then
            ProcessLogFile(objWebApp, strLogFilePath, strFrontEndWebServer, nWebSiteNumber)
        Else
            fileNames = Directory.GetFiles(strLogFilePath, "*.Log")
            For Each fileName In fileNames
                ProcessLogFile(objWebApp, fileName, strFrontEndWebServer, nWebSiteNumber)
                If Not _isRunning Then
                    Exit Sub
                End If
            Next
        End If
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetLogFiles()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads one W3C log file and forwards qualifying records. The file's last-write date decides
    ''' whether it is opened at all, and each record's own date is then checked against the same
    ''' window.
    ''' </summary>
    Private Sub ProcessLogFile(ByVal objWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal strLogFilePath As String, ByVal strFrontEndWebServer As Object, ByVal nWebSiteNumber As Integer)
        On Error GoTo errHandler

        Dim strLoginName As String
        Dim strAccess As String
        Dim strAction As String
        Dim strServerName As String
        Dim strClientIP As String

        Dim dtLogonDate, dt As Date
        Dim bInDateTimeInterval As Boolean = False
        Dim Opening As Boolean = False

        ' Days mode counts whole UTC days back from today. For example, with DaysBack 7, a file
        ' last written 7 days ago gives a difference of 7 and is read, and one written 8 days ago
        ' is skipped. A future date gives a negative difference and is read.
        If Common.ReportDaysOptionSelected Then
            If Not _includeHidden Then
                If Common.IsReportDaysDateRangeChanged Then
                    DaysBack = Common.ReportDays
                End If
            End If
            Dim dtToday As Date = Date.UtcNow.Date
            Dim dtCurrentFileDate As Date = Directory.GetLastWriteTimeUtc(strLogFilePath).Date
            Dim nDifference As Integer = dtToday.Subtract(dtCurrentFileDate).Days
            If nDifference <= DaysBack Then
                bInDateTimeInterval = True
            End If
        Else
            ' Range mode is inclusive at both ends and compares only the date part of the file's
            ' UTC last-write time.
            If Directory.GetLastWriteTimeUtc(strLogFilePath).Date >= Common.ReportStartDate _
             And Directory.GetLastWriteTimeUtc(strLogFilePath).Date <= Common.ReportEndDate Then
                bInDateTimeInterval = True
            End If
        End If

        If bInDateTimeInterval Then
            ' Opening marks the one call whose failure should end the read. The handler then
            ' clears bInDateTimeInterval, and after Resume Next the While test fails, so no
            ' records are read.
            Opening = True
            _logReader.OpenLogFile(strLogFilePath, IISLog.IOMode.ForReading, "W3SVC", nWebSiteNumber, "W3C Extended Log File Format")
            Opening = False
            _logReader.ReadLogRecord()
            ' Each pass clears the fields first, so a value from an earlier record is never
            ' carried into a record that lacks it.
            While bInDateTimeInterval AndAlso (Not (_logReader.AtEndOfLog)) And _isRunning
                strAccess = ""
                strAction = ""
                strLoginName = ""
                strServerName = ""
                strClientIP = ""

                If Not _logReader.ProtocolStatus Is Nothing Then
                    If Not String.IsNullOrEmpty(_logReader.ProtocolStatus.ToString) Then
                        strAccess = _logReader.ProtocolStatus
                    End If
                    ' Only successful requests count as logons. A record with any other status
                    ' still advances the reader at the bottom of the loop.
                    If Not String.IsNullOrEmpty(strAccess) And strAccess = "200" Then
                        If Not _logReader.UserName Is Nothing Then
                            strLoginName = _logReader.UserName
                        End If
                        If Not _logReader.URIStem Is Nothing Then
                            strAction = _logReader.URIStem.ToString
                        End If
                        If Not _logReader.ServerName Is Nothing Then
                            strServerName = _logReader.ServerName.ToString
                        End If
                        If Not _logReader.ClientIP Is Nothing Then
                            strClientIP = _logReader.ClientIP.ToString
                        End If

                        ' The record's date is checked again here, because a file written inside
                        ' the window can still hold older entries.
                        dtLogonDate = CDate(_logReader.DateTime)
                        dt = dtLogonDate.Date

                        ' The server name read from the record goes into the front-end server
                        ' slot. The same converted timestamp fills both the date argument and the
                        ' time argument.
                        If Common.ReportDaysOptionSelected Then
                            Dim dtToday As Date = Date.UtcNow.Date
                            Dim nDifference As Integer = dtToday.Subtract(dt).Days
                            If nDifference <= DaysBack Then
                                'Inserting records into the database
                                ProcessSiteLogons(strServerName, strClientIP, strAction, strLoginName, dtLogonDate.ToLocalTime, dtLogonDate.ToLocalTime, strAccess)
                            End If
                        Else
                            If dt >= Common.ReportStartDate And dt <= Common.ReportEndDate Then
                                'Inserting records into the database
                                ProcessSiteLogons(strServerName, strClientIP, strAction, strLoginName, dtLogonDate.ToLocalTime, dtLogonDate.ToLocalTime, strAccess)
                            End If
                        End If
                    End If

                End If
                _logReader.ReadLogRecord()
            End While
            _logReader.CloseLogFiles(IISLog.IOMode.ForReading)
        End If

        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessFile()", CStr(Err.Number) & vbTab & Err.Description & vbTab)
        ' A file that cannot be opened is skipped rather than read.
        If Opening Then bInDateTimeInterval = False
        Resume Next
    End Sub

#End Region

    ''' <summary>
    ''' Runs once for each accepted log record, so every record walks all the webs in scope. Scope 1
    ''' covers every web of every site collection in the web application found at _targetUrl; any
    ''' other scope opens only the root web of _targetUrl.
    ''' </summary>
    Private Sub ProcessSiteLogons(ByVal strFrontEndWebServer As String, ByVal strClientIP As String, ByVal strAction As String, ByVal strUserName As String, ByVal dtLogonDate As Date, ByVal dtLogonTime As Date, ByVal strAccess As String)
        On Error GoTo errHandler

        Dim objWeb As SPWeb = Nothing
        If _reportScope = 1 Then
            Dim objWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not objWebApp Is Nothing Then
                Dim spSites As SPSiteCollection = objWebApp.Sites
                Dim objSite As SPSite
                _processedCount = 0
                For Each objSite In spSites
                    Dim spWebColl As SPWebCollection = objSite.AllWebs
                    ' Each web from AllWebs is closed and disposed right after its record is
                    ' written, before the next web is opened.
                    For Each objWeb In spWebColl
                        CheckSitePermissions(objWeb)
                        'Inserting records into the database
                        WriteLogonRecord(objWeb, strFrontEndWebServer, strClientIP, strAction, strUserName, dtLogonDate, dtLogonTime, strAccess)

                        If Not objWeb Is Nothing Then
                            objWeb.Close()
                            objWeb.Dispose()
                            objWeb = Nothing
                        End If
                    Next
                    objSite.Dispose()
                Next
                objWebApp = Nothing
            End If
        Else
            ' Both the web and its SPSite are disposed here, because this method created them.
            Dim objTargetSite As New SPSite(_targetUrl)
            objWeb = objTargetSite.OpenWeb()
            CheckSitePermissions(objWeb)
            WriteLogonRecord(objWeb, strFrontEndWebServer, strClientIP, strAction, strUserName, dtLogonDate, dtLogonTime, strAccess)
            If Not objWeb Is Nothing Then
                objWeb.Close()
                objWeb.Dispose()
                objWeb = Nothing
            End If
            If Not objTargetSite Is Nothing Then objTargetSite.Dispose()
        End If
        Exit Sub

errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteLogonUsersInformation()", CStr(Err.Number) & vbTab & Err.Description & vbTab & If(objWeb Is Nothing, _targetUrl, objWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes a logon row for this web only when the requested URL falls under one of its lists.
    ''' With scope 2 it then repeats the check for each subweb the current user can reach.
    ''' </summary>
    Private Sub WriteLogonRecord(ByVal currentWeb As SPWeb, ByVal strFrontEndWebServer As String, ByVal strClientIP As String, ByVal strAction As String, ByVal strUserName As String, ByVal dtLogonDate As DateTime, ByVal dtLogonTime As Date, ByVal strAccess As String)
        On Error GoTo errHandler

        Dim bWebExist As Boolean
        If Not (currentWeb Is Nothing) Then
            Dim objList As SPList
            ' A web that fails IsValidUrl is skipped together with its subwebs, because the
            ' recursion below sits inside this check.
            If CommonFunctions2.IsValidUrl(currentWeb.Url, _includeHidden, False, Nothing) Then
                bWebExist = False
                For Each objList In currentWeb.Lists
                    ' A "/" is added to both sides so that matching happens on whole path
                    ' segments. For example, "/s/Lists/Tasks/x.aspx/" starts with
                    ' "/s/Lists/Tasks/" but "/s/Lists/TasksOld/" does not. The action is
                    ' URL-decoded first, so "%20" in the log matches a space in the list path.
                    If (HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strAction, True))).ToString & "/").StartsWith(objList.RootFolder.ServerRelativeUrl & "/") Then
                        bWebExist = True
                        Exit For
                    End If
                Next

                If bWebExist Then
                    'Inserting records into the database
                    Dim objDataRow As DataRow = Nothing
                    ' Date and time are stored as separate strings, formatted with the current
                    ' culture's short date and long time patterns.
                    objDataRow = _reportTable.NewRow()
                    objDataRow("Web URL") = currentWeb.Url
                    objDataRow("Web Title") = currentWeb.Title
                    If Not IsDBNull(strUserName) Then
                        objDataRow("User name") = strUserName
                    End If
                    If Not IsDBNull(dtLogonDate) Then
                        objDataRow("Logon Date") = dtLogonDate.ToShortDateString()
                    End If
                    If Not IsDBNull(dtLogonTime) Then
                        objDataRow("Logon Time") = dtLogonTime.ToLongTimeString()
                    End If
                    If Not IsDBNull(strFrontEndWebServer) Then
                        objDataRow("Front-end Web Server") = strFrontEndWebServer
                    End If
                    If Not IsDBNull(strClientIP) Then
                        objDataRow("Client IP") = strClientIP
                    End If
                    ' The row is saved right away and the table is then emptied, so _reportTable
                    ' holds at most this one row between calls.
                    _reportTable.Rows.Add(objDataRow)
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If Not objDataRow Is Nothing Then
                        objDataRow = Nothing
                    End If
                End If

                'Recursively processing all the subsites
                If _reportScope = 2 Then
                    ' Only subwebs the current user can reach are visited. Scope 2
                    ' recurses, scope 1 already visits every web through AllWebs, and any
                    ' other scope writes only the given web.
                    Dim subWebs As SPWebCollection = currentWeb.GetSubwebsForCurrentUser
                    Dim web As SPWeb
                    For Each web In subWebs
                        CheckSitePermissions(web)
                        WriteLogonRecord(web, strFrontEndWebServer, strClientIP, strAction, strUserName, dtLogonDate, dtLogonTime, strAccess)
                        ' Each subweb is disposed after its whole subtree has been processed.
                        web.Dispose()
                    Next
                End If
            End If
        End If

        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteLogonUsersInformationIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & currentWeb.Url)
        Resume Next

    End Sub
#End Region

#Region "SiteActivityInformationReport"

    ''' <summary>
    ''' Fills a local table that maps each web URL under _targetUrl to the paths of its lists. Both
    ''' the opened web and its parent site are disposed in Finally, even when the walk fails.
    ''' </summary>
    Private Sub CollectAllListPaths()
        Dim hashMap As Hashtable
        Dim objWeb As SPWeb = Nothing
        hashMap = New Hashtable
        Try
            objWeb = New SPSite(_targetUrl).OpenWeb
            CollectWebListPaths(objWeb, hashMap)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAllLists()", ex.Message)
        Finally
            If objWeb IsNot Nothing Then
                objWeb.Site.Dispose()
                objWeb.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Visits the web first and then recurses into Webs. An exception, such as a duplicate key in
    ''' Hashtable.Add, is logged, and the subwebs of that web are not visited.
    ''' </summary>
    Private Sub CollectWebListPaths(ByVal wObj As SPWeb, ByRef table As Hashtable)
        Dim allLinks As String = ""
        Try

            If wObj.Lists.Count > 0 Then
                Dim objList As SPList
                For Each objList In wObj.Lists
                    ' Each path is put in front of the ones before it, so the lists end up in
                    ' reverse order. For example, lists A then B give "B|A|", which becomes "B|A"
                    ' below.
                    allLinks = objList.RootFolder.ServerRelativeUrl & "|" & allLinks
                Next

                If allLinks.EndsWith("|") Then
                    allLinks = allLinks.Remove(allLinks.LastIndexOf("|"), 1)
                End If

                If Not table Is Nothing Then
                    ' A web with no lists gets no entry, but its subwebs are still visited.
                    table.Add(wObj.Url, allLinks)
                End If
            End If

            If wObj.Webs.Count > 0 Then
                Dim subWeb As SPWeb
                For Each subWeb In wObj.Webs
                    CollectWebListPaths(subWeb, table)
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateLists()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point of the activity report. Scope 1 visits every web from AllWebs in each site
    ''' collection of the web application; any other scope starts at the root web of _targetUrl and
    ''' leaves further recursion to ProcessWebActivity.
    ''' </summary>
    Private Sub ProcessSiteActivity()
        On Error GoTo errHandler

        NotifyMessage("Retrieving details for '" & _targetUrl & "'", 0)
        Dim objWeb As SPWeb = Nothing
        Dim objTargetSite As SPSite = Nothing

        If _reportScope = 1 Then
            Dim objWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not objWebApp Is Nothing Then
                Dim spSites As SPSiteCollection = objWebApp.Sites
                Dim objSite As SPSite
                For Each objSite In spSites
                    Dim spWebColl As SPWebCollection = objSite.AllWebs
                    For Each objWeb In spWebColl
                        ' CheckSignal is checked before each web. When it returns True, the
                        ' current web and site are disposed before leaving, because the disposals
                        ' after the loop are not reached.
                        If CheckSignal() Then
                            objWeb.Dispose()
                            objSite.Dispose()
                            Exit Sub
                        End If
                        'Get the web 
                        CheckSitePermissions(objWeb)
                        ' The title is used when it is not empty; otherwise the URL names the web
                        ' in the progress message.
                        NotifyMessage("Retrieving " & _reportName & " information for '" & IIf(objWeb.Title.ToString() <> "", objWeb.Title, objWeb.Url) & "'", 0)
                        ProcessWebActivity(objWeb)
                        objWeb.Dispose()
                        objWeb = Nothing
                    Next
                    objSite.Dispose()
                Next
                spSites = Nothing
                objWebApp = Nothing
            End If
        Else
            objTargetSite = New SPSite(_targetUrl)
            objWeb = objTargetSite.OpenWeb()
            CheckSitePermissions(objWeb)
            NotifyMessage("Retrieving " & _reportName & " information for '" & IIf(objWeb.Title.ToString() <> "", objWeb.Title, objWeb.Url) & "'", 0)
            ProcessWebActivity(objWeb)
        End If

        ' In scope 1 objWeb is already Nothing here, so only the single-web path closes a web and
        ' a site at this point.
        If Not objWeb Is Nothing Then
            objWeb.Close()
            objWeb.Dispose()
            objWeb = Nothing
        End If
        If Not objTargetSite Is Nothing Then objTargetSite.Dispose()
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteActivityInformation()", CStr(Err.Number) & vbTab & Err.Description & vbTab & If(objWeb Is Nothing, _targetUrl, objWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes the activity row for this web. For scope 1 or 2 it then recurses into its direct
    ''' subwebs, disposing each one and stopping when CheckSignal returns True.
    ''' </summary>
    Private Sub ProcessWebActivity(ByVal currentWeb As SPWeb)
        On Error GoTo errHandler
        If Not (currentWeb Is Nothing) Then
            If CommonFunctions2.IsValidUrl(currentWeb.Url, _includeHidden, False, Nothing) Then
                'Inserting records into the database
                CollectUserMaps(currentWeb, (ReportFilter.SPWEB))
                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim subWebs As SPWebCollection = currentWeb.Webs
                    Dim web As SPWeb
                    For Each web In subWebs
                        If CheckSignal() Then
                            web.Dispose()
                            Exit Sub
                        End If
                        CheckSitePermissions(web)
                        ProcessWebActivity(web)
                        web.Dispose()
                    Next
                End If
            End If
        End If
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteActivityInformationIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & currentWeb.Url)
        Resume Next
    End Sub

#Region "Getting details from the Site"

    ''' <summary>
    ''' Builds two lookups from the site's users, display name to login name and ID to login name,
    ''' and keeps the first entry when a key repeats. It then hands both to
    ''' RecordFirstAndLastActivity.
    ''' </summary>
    Private Sub CollectUserMaps(ByVal currentWeb As SPWeb, ByVal enumSite As ReportFilter)
        Try

            Dim arrUsers As New Hashtable()
            Dim arrUserIds As New Hashtable()

            Dim objUser As Microsoft.SharePoint.SPUser
            For Each objUser In currentWeb.SiteUsers
                If Not arrUsers.Contains(objUser.Name) Then
                    arrUsers.Add(objUser.Name, objUser.LoginName)
                End If
                If Not arrUserIds.Contains(objUser.ID) Then
                    arrUserIds.Add(objUser.ID, objUser.LoginName)
                End If
            Next
            RecordFirstAndLastActivity(currentWeb, arrUsers, arrUserIds)
            arrUsers = Nothing
            arrUserIds = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteActivities()", CStr(Err.Number) & vbTab & Err.Description & vbTab & currentWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Adds exactly one row for the web: always its URL and title, plus first and last change
    ''' details when BuildChangeQuery reports activity. Details are filled only for non-empty
    ''' values.
    ''' </summary>
    Private Sub RecordFirstAndLastActivity(ByVal currentWeb As SPWeb, ByVal arrUsers As Hashtable, ByVal arrUserIds As Hashtable)
        Dim objChanges As SPChangeCollection = Nothing
        Dim strAction As String = ""
        Dim strAccess As String = ""
        Dim strLoginName As String = ""
        Dim strServerName As String = ""
        Dim objFirstChange As SPChange = Nothing
        Dim objLastChange As SPChange = Nothing
        Dim nItemCount As Integer = 0
        Try
            Dim objChnageQuery As SPChangeQuery = Nothing
            objChanges = Nothing
            Dim chgToken As SPChangeToken = Nothing
            Dim chgTokenStart As SPChangeToken = Nothing
            Dim objDataRow As DataRow = Nothing
            Dim bWebProgress As Boolean = False
            nItemCount = 0

            ' The returned flag decides whether the change log is read at all. A web without
            ' activity still gets a row with only its URL and title.
            Dim bAnyActivity As Boolean = BuildChangeQuery(currentWeb, ReportFilter.SPWEB, chgToken, chgTokenStart, objChnageQuery)

            objDataRow = _reportTable.NewRow
            objDataRow("web URL") = currentWeb.Url
            objDataRow("web Title") = currentWeb.Title


            If bAnyActivity Then
                objChanges = currentWeb.GetChanges(objChnageQuery)

                If Not objChanges Is Nothing Then
                    ' Common.ChangeLogReportsDataAvailableSinceDate keeps the earliest
                    ' first-change time seen across webs, and Date.MinValue means "not set". For
                    ' example, it starts unset, the first web gives day 5 and sets it, a later web
                    ' gives day 3 and lowers it, and day 8 leaves it unchanged.
                    Dim dtActivityLogDataAvailableSince As DateTime = CommonFunctions.GetFirstChangeTime(objChanges)

                    If Common.ChangeLogReportsDataAvailableSinceDate = Date.MinValue And dtActivityLogDataAvailableSince <> Date.MinValue Then
                        Common.ChangeLogReportsDataAvailableSinceDate = dtActivityLogDataAvailableSince
                    ElseIf Common.ChangeLogReportsDataAvailableSinceDate <> Date.MinValue And dtActivityLogDataAvailableSince <> Date.MinValue Then
                        If dtActivityLogDataAvailableSince < Common.ChangeLogReportsDataAvailableSinceDate Then
                            Common.ChangeLogReportsDataAvailableSinceDate = dtActivityLogDataAvailableSince
                        End If
                    End If

                    ' Here nItemCount equals the size of the first batch, because it started at 0,
                    ' so index nItemCount - 1 is that batch's last change.
                    If objChanges.Count > 0 Then
                        nItemCount += objChanges.Count
                        objFirstChange = objChanges(0)
                        If objChanges.Count = 1 Then
                            objLastChange = objFirstChange
                        Else
                            ' A batch smaller than FetchLimit is taken as the last one.
                            ' Paging continues with the same query from each batch's last change
                            ' token while a batch reaches FetchLimit, and stops at a smaller batch or at
                            ' an empty batch. An empty batch keeps the last change of the
                            ' batch before it.
                            objChnageQuery.ChangeTokenStart = objChanges.LastChangeToken
                            Do While True
                                ' Example with FetchLimit 100: a first batch of 40 ends at index
                                ' 39. A first batch of 100 takes index 99, then fetches again. If
                                ' the next batch has 30 items, index 29 is taken and paging stops;
                                ' if it has 0 items, index 99 of the first batch is kept.
                                If objChanges.Count < objChnageQuery.FetchLimit Then
                                    objLastChange = objChanges(nItemCount - 1)
                                    Exit Do
                                Else
                                    objLastChange = objChanges(objChanges.Count - 1)
                                    objChanges = currentWeb.GetChanges(objChnageQuery)
                                    nItemCount = objChanges.Count
                                    objChnageQuery.ChangeTokenStart = objChanges.LastChangeToken

                                    If nItemCount > 0 Then
                                        objLastChange = objChanges(nItemCount - 1)
                                    End If
                                End If
                                If nItemCount <= 0 Then
                                    Exit Do
                                End If
                            Loop
                        End If

                        If Not objFirstChange Is Nothing Then

                            objDataRow("First Activity Date") = objFirstChange.Time.ToLocalTime
                            ' A Delete change still gives the First Activity Date, but its
                            ' transaction and user columns are left empty.
                            If objFirstChange.ChangeType <> SPChangeType.Delete Then
                                GetSPChangeDetails(currentWeb, objFirstChange, Nothing, strAction, strServerName, strLoginName, strAccess)
                                If Not String.IsNullOrEmpty(strAccess) Then
                                    objDataRow("First Activity - Transaction") = strAccess
                                End If
                                If Not String.IsNullOrEmpty(strLoginName) Then
                                    ' When the returned name matches a display-name key in
                                    ' arrUsers, it is replaced by that user's login name;
                                    ' otherwise it is written unchanged.
                                    If arrUsers.ContainsKey(strLoginName) Then
                                        strLoginName = arrUsers(strLoginName)
                                    End If

                                    objDataRow("First Activity - User Name") = strLoginName
                                End If
                            End If

                        End If

                        ' When the only change is the first one, its details are reused for
                        ' the Last columns. If that change was a Delete, no details were
                        ' fetched, so only the Last Activity Date is filled.
                        If Not objLastChange Is objFirstChange Then
                            strAction = ""
                            strAccess = ""
                            strLoginName = ""
                            strServerName = ""
                            If Not objLastChange Is Nothing Then
                                GetSPChangeDetails(currentWeb, objLastChange, Nothing, strAction, strServerName, strLoginName, strAccess)
                            End If
                        End If

                        ' objLastChange is set whenever the batch count is above zero, so this
                        ' line is reached only with a change in hand.
                        objDataRow("Last Activity Date") = objLastChange.Time.ToLocalTime
                        If Not String.IsNullOrEmpty(strAccess) Then
                            objDataRow("Last Activity - Transaction") = strAccess
                        End If
                        If Not String.IsNullOrEmpty(strLoginName) Then
                            If arrUsers.ContainsKey(strLoginName) Then
                                strLoginName = arrUsers(strLoginName)
                            End If

                            objDataRow("Last Activity - User Name") = strLoginName
                        End If

                        objFirstChange = Nothing
                        objLastChange = Nothing
                        objChanges = Nothing
                    End If
                End If
            End If
            ' The row is saved even when there was no activity, so every web that reaches this
            ' point appears in the report.
            _reportTable.Rows.Add(objDataRow)
            _reportAdapter.Update(_reportTable)

            ' bWebProgress is local, so the progress message is sent once for each call, that is,
            ' once per web.
            If Not bWebProgress Then
                NotifyMessage("Retrieving " & _reportName & " information for '" & currentWeb.Title & "'", _webPercent)
                bWebProgress = True
            End If

            objDataRow = Nothing

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFirstAndLastActivity()", CStr(Err.Number) & vbTab & Err.Description, currentWeb.Url)
        End Try
    End Sub

#End Region

#End Region

End Class
