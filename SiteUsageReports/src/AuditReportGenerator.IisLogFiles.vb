' Reads IIS W3C log files from each front-end server's log folders to report either visits to the
' current list or item deletions under it. GetListLastDeletedItems gathers the log folders of
' every server for each alternate-URL zone and passes each log file whose times fall in the report
' window to CollectLogDetails2. CollectLogDetails2 creates the shared _logReader and _fieldMap and
' resets _hasResults, then goes through GetLogFiles2 to ProcessFile2, so those fields exist before
' any record is read. ProcessFile2 filters the file by the chosen date range and walks its
' records. It records visits itself when the report label is "List Visits" and otherwise hands
' each record to ProcessLine2, which writes a Deleted By / Deleted Date row to _reportTable.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Web
Imports System.Web.HttpUtility
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.CommonFunctions
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter


    'Finds the last delete information of the list and its items from the IIS logs
    Private Sub GetListLastDeletedItems()
        ' Any failing statement is logged with the current web's URL and then skipped by Resume
        ' Next, so one bad zone, folder or file does not end the scan of the rest.
        On Error GoTo ErrorHandler

        Dim strFilename As String = ""
        Dim logFilePath As String
        Dim FileAttributeFilter As Object = Nothing

        ReportProgress("Retrieving " & _reportLabel & " information for '" & _siteUrl & "'", 0)
        If ShouldCancelCollection() Then
            Exit Sub
        End If

        Dim EndDate As DateTime
        Dim StartDate As DateTime
        ' StartDate and EndDate are filled here and are later compared with each log file's
        ' creation and last-write times to choose which files are read.
        Call FindStartAndEndDate(StartDate, EndDate)

        Dim matchingFileCount As Integer = 0


        Dim webApp As SPWebApplication
        Dim WAPath As String
        Dim PortNumber As Long
        ' The web application is found from the site URL; if none is found, the method ends
        ' without reading any log.
        webApp = SPWebApplication.Lookup(New System.Uri(_siteUrl))
        Dim _sourceSiteUrlZone As SPUrlZone = FindUrlZone(_siteUrl)
        If webApp IsNot Nothing Then
            Dim alternateUrls As SPAlternateUrlCollection = webApp.AlternateUrls
            ' Each server's log folder is read once, also when several alternate URLs name it.
            Dim visitedFolders As New ArrayList()
            ' The missing-path list and flag are reset once, before the alternate URLs are
            ' walked, so they describe every zone.
            If _missingLogFolders.Count > 0 Then
                _missingLogFolders.Clear()
            End If
            _hasMissingPaths = False

            For Each alternateUrl As Microsoft.SharePoint.Administration.SPAlternateUrl In alternateUrls
                Dim alternateUrlZone As SPUrlZone = FindUrlZone(alternateUrl.Uri.ToString())
                ' Each alternate URL is resolved to its zone's response URI, which selects the IIS
                ' log rows read from the XML file; PortNumber, as used below, names the W3SVC site
                ' folder.
                WAPath = webApp.GetResponseUri(alternateUrlZone).ToString()
                Dim dtTable As New DataTable("IISLogFilePathTable")
                Call CommonFunctions2.GetIisLogFilesPathFromXmlFile(WAPath, dtTable, PortNumber)
                If dtTable.Rows.Count > 0 Then

                    ' Directories are grouped per server into one "|"-joined string, for example
                    ' two rows for one server naming C:\Logs and D:\Logs become "C:\Logs|D:\Logs".
                    Dim logFoldersByServer As New Hashtable()
                    Dim IISLogFilePath As String = ""
                    Dim serverName As String = ""
                    For Each drTableRow As DataRow In dtTable.Rows
                        serverName = drTableRow.Item("Front-end Web Server")
                        IISLogFilePath = drTableRow.Item("IIS log directory")
                        If logFoldersByServer.ContainsKey(serverName) Then
                            IISLogFilePath = logFoldersByServer(serverName).ToString & "|" & IISLogFilePath
                            ' A Hashtable value cannot be appended in place, so the old entry is
                            ' removed and the joined string is added back under the same server
                            ' name.
                            logFoldersByServer.Remove(serverName)
                            logFoldersByServer.Add(drTableRow.Item("Front-end Web Server"), IISLogFilePath)
                        Else
                            logFoldersByServer.Add(drTableRow.Item("Front-end Web Server"), IISLogFilePath)
                        End If
                        serverName = ""
                        IISLogFilePath = ""
                    Next
                    For Each getHostName As Object In logFoldersByServer.Keys
                        Common.SharePointWebServerName = ""
                        ' ProcessLine2 copies this shared name into each row, so it must be set
                        ' before that server's files are read.
                        Common.SharePointWebServerName = getHostName.ToString

                        Dim logFolders() As String
                        logFolders = logFoldersByServer(getHostName).ToString.Split("|"c)

                        ' Sorting gives a fixed order in which the server's folders are read.
                        Array.Sort(logFolders)
                        For folderIndex As Integer = 0 To logFolders.Length - 1
                            strFilename = ""
                            Dim file_name As String = logFolders(folderIndex)

                            ' The test ignores case, so with port 80 "D:\Logs\W3SVC80" is used as
                            ' it stands while "D:\Logs" becomes "D:\Logs\W3SVC80".
                            If LCase(file_name).Contains(LCase("W3SVC" & PortNumber)) Then


                                strFilename = file_name

                            Else
                                strFilename = IO.Path.Combine(file_name, "W3SVC" & PortNumber)
                            End If
                            ' The key joins the server name with the lowercased path, so the same
                            ' path on two servers is read for each server, but only once per
                            ' server across all zones.
                            If visitedFolders.Contains(getHostName.ToString & "|" & LCase(strFilename)) Then
                                Continue For
                                'File Path evaluated Twice, thereby counting Error Report Collect IIS Path Error Two times.
                            End If
                            If Directory.Exists(strFilename) Then
                                visitedFolders.Add(getHostName.ToString & "|" & LCase(strFilename))

                                Dim arrFiles() As String
                                Dim logFile As String
                                arrFiles = Directory.GetFiles(strFilename)
                                If Not arrFiles Is Nothing Then
                                    For Each logFile In arrFiles
                                        If ShouldCancelCollection() Then
                                            Exit For
                                        End If
                                        logFilePath = logFile

                                        ' Every file's last-write time is added to
                                        ' Common.ListToDate, including files that fall outside the
                                        ' window.
                                        Dim CreationTime As DateTime = File.GetCreationTime(logFilePath)
                                        Dim lastWriteTime As DateTime = File.GetLastWriteTime(logFilePath)

                                        Common.ListToDate.Add(lastWriteTime)
                                        ' A file is read if either its creation or its last-write
                                        ' time is inside the window, both ends included. For a
                                        ' window of the 1st to the 7th, a file created on the 28th
                                        ' of the month before and last written on the 3rd is read.
                                        If (CreationTime >= StartDate And CreationTime <= EndDate) Or (lastWriteTime <= EndDate And lastWriteTime >= StartDate) Then


                                            ' The running count is passed as Extract and shows in
                                            ' the progress text as "n of total".
                                            matchingFileCount += 1
                                            CollectLogDetails2(webApp, logFilePath, FileAttributeFilter, CInt(PortNumber), matchingFileCount)

                                        End If
                                    Next logFile
                                    arrFiles = Nothing

                                Else
                                    _hasMissingPaths = True
                                    _emptyLogFolders.Add(strFilename)
                                End If

                            Else
                                ' A missing folder is logged each time it is met, but it is added
                                ' to _missingLogFolders only once.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListLastDeletedItemsInformation()", "The path specified " & strFilename & " does not exist.")
                                _hasMissingPaths = True
                                If Not _missingLogFolders.Contains(strFilename) Then
                                    _missingLogFolders.Add(strFilename)
                                End If
                            End If

                        Next folderIndex


                        logFolders = Nothing

                    Next
                    logFoldersByServer = Nothing
                End If
                dtTable = Nothing
            Next
            webApp = Nothing


        End If
        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListLastDeletedItemsInformation()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Converts a file's length to megabytes, rounded to two decimals and never shown below 1.
    ''' </summary>
    Private Function CalculateLogFileSize(ByVal fname As String) As String
        Try
            Dim myFile As New FileInfo(fname)
            Dim iFileSize As Double = myFile.Length
            ' Format returns text that is converted back to a Double. For example, 3,670,016 bytes
            ' gives 3.5 and the result " (3.5 MB)", while 524,288 bytes gives 0.5, which is raised
            ' to 1 to give " (1 MB)".
            iFileSize = Format((iFileSize / (1024 * 1024)), "#.00")
            If iFileSize < 1 Then iFileSize = 1
            CalculateLogFileSize = " (" & iFileSize.ToString & " MB)"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CalculateSizeOfLogFile()", ex.Message)
            ' On any failure the caller gets an empty string, so no size is shown.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A new log reader and Scripting.Dictionary are made for each file and released afterwards.
    ''' _hasResults is set to True first, because both GetLogFiles2 and the record loop in
    ''' ProcessFile2 stop while it is False. SkipLineCount is only passed along and is never read by
    ''' ProcessFile2.
    ''' </summary>
    Private Sub CollectLogDetails2(ByVal webApplication As SPWebApplication, ByVal strFilename As String, ByVal SkipLineCount As Object, ByVal PortNumber As Integer, Optional ByVal Extract As Integer = 0)
        On Error GoTo errhand

        'Create the object
        _logReader = New IISLog.LogScriptingClass
        _fieldMap = CreateObject("Scripting.Dictionary")

        _hasResults = True
        GetLogFiles2(webApplication, strFilename, SkipLineCount, PortNumber, Extract)

        _logReader = Nothing
        _fieldMap = Nothing
        Exit Sub
errhand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectLogDetails()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next
    End Sub

    Private Sub GetLogFiles2(ByVal webApplication As SPWebApplication, ByVal strFileName As String, ByVal SkipLineCount As Object, ByVal PortNumber As Integer, Optional ByVal Extract As Integer = 0)

        On Error GoTo errhand
        Dim file_name As String
        ' The path may name one file, which is the case when called from GetListLastDeletedItems,
        ' or a folder, whose *.Log files are then read in turn until _hasResults turns False.
        If File.Exists(strFileName) Then
            Call ProcessFile2(webApplication, strFileName, SkipLineCount, PortNumber, Extract)
        Else
            Dim arrFiles() As String
            ' Get the files from the current folder satisfying our filter condition
            arrFiles = Directory.GetFiles(strFileName, "*.Log")
            If Not arrFiles Is Nothing Then
                For Each file_name In arrFiles
                    Call ProcessFile2(webApplication, file_name, SkipLineCount, PortNumber, Extract)
                    If Not _hasResults Then
                        Exit Sub
                    End If
                Next file_name
            End If
            arrFiles = Nothing
        End If
        Exit Sub
errhand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetLogFiles()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next
    End Sub


    ''' <summary>
    ''' Reads one log file only if its last-write date falls in the selected date range, then
    ''' handles every record in turn. On the "List Visits" label it reports progress and records
    ''' matching visits itself; on any other label it hands each record to ProcessLine2.
    ''' </summary>
    Private Sub ProcessFile2(ByVal webApplication As SPWebApplication, ByVal strFilename As String, ByVal SkipLineCount As Object, ByVal PortNumber As Integer, Optional ByVal Extract As Integer = 0)
        Dim CompletedLines As Integer
        Dim logOpened As Boolean = False


        Try

            Dim webAppReport As New WebApplicationReportCategory2
            ' The web application's log file count is the total shown in the progress text.
            Dim logFileCount As Integer = webAppReport.GetLogFileCount(webApplication)
            CompletedLines = 0
            Dim AmountCommittedSoFar As Double = 0

            Dim AmountCommittedSinceLastReport As Double = 0

            Dim IncludeFileImport As Boolean = False
            Dim ShortFilename As String
            ShortFilename = Mid$(strFilename, InStrRev(strFilename, "\") + 1)

            'Only process the log file if it has log entries since the start date
            If _dateRangeOption = "Last N Days" Then

                'Have the report days been changed from the UI form?
                If _isScheduledTask = False Then
                    ' Interactive runs take the day count from the UI when it has changed, while
                    ' scheduled runs keep their own _reportDays.
                    If Common.IsReportDaysDateRangeChanged = True Then
                        _reportDays = Common.ReportDays
                    End If
                End If

                Dim nowDateTime As DateTime
                nowDateTime = DateTime.UtcNow
                Dim nowDate As DateTime
                nowDate = nowDateTime.Date

                Dim lastWriteDateTime As DateTime
                lastWriteDateTime = Directory.GetLastWriteTimeUtc(strFilename)
                Dim lastWriteDate As DateTime = lastWriteDateTime.Date

                'Has the file been written to since the start date?

                Dim nDays As Integer = nowDate.Subtract(lastWriteDate).Days
                ' Whole days are counted between today's UTC date and the file's UTC last-write
                ' date. With _reportDays = 7, a file last written 3 days ago gives 3 and is read,
                ' but one written 8 days ago is skipped.
                If nDays <= _reportDays Then
                    IncludeFileImport = True
                End If

            Else
                If _dateRangeOption = "Today" Then
                    ' "Today" and "Yesterday" cover one whole day, from midnight to 23:59:59.
                    Common.ReportStartDate = Date.Now.Date
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                ElseIf _dateRangeOption = "Yesterday" Then
                    Common.ReportStartDate = Date.Now.Date.AddDays(-1)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                ElseIf _dateRangeOption = "This Week" Then

                    'Go back to the first day of the week.
                    Common.ReportStartDate = DateAndTime.Now.Date
                    Dim FirstDayInWeek As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    ' Starting from today, the date steps back one day at a time until it reaches
                    ' the culture's first day of the week. If the week starts on Sunday, a
                    ' Wednesday steps back 3 days.
                    Do While Common.ReportStartDate.DayOfWeek <> FirstDayInWeek
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                    Loop
                    Common.ReportEndDate = Date.Now

                ElseIf _dateRangeOption = "Last Week" Then
                    Common.ReportStartDate = DateAndTime.Now.Date

                    'Go back to the first day of the week.
                    Dim FirstDayInWeek As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    Do While Common.ReportStartDate.DayOfWeek <> FirstDayInWeek
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                    Loop
                    ' "Last Week" moves a further 7 days back from the start of this week and ends
                    ' one second before this week begins. If this week starts on Sunday the 8th,
                    ' the range runs from the 1st to the 7th at 23:59:59.
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-7) ' Only change is with Last_Week
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                    Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)

                ElseIf _dateRangeOption = "Custom" Then
                    Common.ReportStartDate = _customStartDate
                    Common.ReportEndDate = _customEndDate
                End If

                'Has the file been written to since the General Report start date?

                Dim lastWrittenToDateTime As DateTime
                lastWrittenToDateTime = Directory.GetLastWriteTimeUtc(strFilename)
                Dim lastWrittenToDate As DateTime
                lastWrittenToDate = lastWrittenToDateTime.Date
                ' Both window ends are included. An option that matches none of the branches above
                ' leaves the Common dates as an earlier run set them.
                If lastWrittenToDate >= Common.ReportStartDate And lastWrittenToDate <= Common.ReportEndDate Then
                    IncludeFileImport = True
                End If
            End If

            If IncludeFileImport Then

                'Open the file and read all the lines that meet the filter criteria

                Dim ShortFileNameLocation As String = ""

                Try
                    Dim pathParts() As String
                    Dim Seperator() As Char
                    Seperator = "\"
                    pathParts = strFilename.Split(Seperator)
                    ShortFileNameLocation = pathParts.GetValue(pathParts.Length - 1)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessFile()", ex.Message)
                End Try

                ' logOpened records that the file is open, so the Finally block closes it only
                ' when the loop did not.
                _logReader.OpenLogFile(strFilename, IISLog.IOMode.ForReading, "W3SVC", PortNumber, "W3C Extended Log File Format")
                logOpened = True


                ' The first record is read before the loop and each next one at the end of the
                ' body, so AtEndOfLog is tested after every read and an empty log skips the loop.
                _logReader.ReadLogRecord()
                Do While Not _logReader.AtEndOfLog And _hasResults
                    If _reportLabel = "List Visits" Then

                        'Update the counters
                        Dim nfi As System.Globalization.NumberFormatInfo = (New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, False)).NumberFormat
                        nfi.NumberDecimalDigits = 0
                        CompletedLines = CompletedLines + 1

                        ' When no marquee text is set, the message gets an extra blank line before
                        ' the count.
                        If String.IsNullOrEmpty(_marqueeText) Then
                            ReportProgress("Processing " & ShortFileNameLocation & " (" & Extract.ToString("n", nfi) & " of " & logFileCount.ToString("n", nfi) & ")..." & vbNewLine & vbNewLine & CompletedLines.ToString("n", nfi) & " log entries processed in this file so far.", 0)
                        Else
                            ReportProgress("Processing " & ShortFileNameLocation & " (" & Extract.ToString("n", nfi) & " of " & logFileCount.ToString("n", nfi) & ")..." & vbNewLine & CompletedLines.ToString("n", nfi) & " log entries processed in this file so far.", 0)
                        End If

                        Dim cs_username As String = ""
                        Dim cs_uristem As String = ""
                        Dim urlEncode As String = ""

                        If Not _logReader.UserName Is Nothing Then
                            cs_username = _logReader.UserName.ToString
                        End If
                        ' Records with no user name are counted in the progress text but never
                        ' recorded as visits.
                        If Not String.IsNullOrEmpty(cs_username) Then
                            If Not _logReader.URIStem Is Nothing Then
                                cs_uristem = _logReader.URIStem.ToString()
                            End If

                            ' With no current list urlEncode stays empty, and every URI (each
                            ' starts with "/") then matches.
                            If Not _currentList Is Nothing Then
                                urlEncode = _currentList.RootFolder.ServerRelativeUrl
                            End If


                            Dim LogRecordDateTime As Date = CDate(_logReader.DateTime)
                            Dim dt As DateTime = LogRecordDateTime.Date
                            ' When the day-count option is selected, each record is kept if its
                            ' date is within _reportDays of today's UTC date. With _reportDays =
                            ' 3, a record dated 3 days ago gives 3 and is kept.
                            If Common.ReportDaysOptionSelected Then
                                'Process all records from log file if "Last N Days", else filter log entries based on start and end date.

                                Dim nowDate As DateTime
                                nowDate = DateTime.UtcNow.Date
                                Dim nDays As Integer = nowDate.Subtract(dt).Days
                                If nDays <= _reportDays Then
                                    If Not IsNothing(cs_username) Then


                                        ' The stem is URL-decoded before the case-sensitive test, so
                                        ' encoded characters such as %20 still match the list root
                                        ' folder; it must be that folder or under it, not a longer
                                        ' folder name that starts with it.
                                        If (UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(cs_uristem, True))) & "/").StartsWith(urlEncode & "/") Then

                                            Call RecordVisit(webApplication, _logReader, _fieldMap)

                                        End If
                                    End If
                                End If

                            Else
                                ' The record's date is at midnight and ReportEndDate is 23:59:59
                                ' on the last day, so records from the whole last day are
                                ' included.
                                If (dt >= Common.ReportStartDate And dt <= Common.ReportEndDate) Then

                                    If (UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(cs_uristem, True))) & "/").StartsWith(urlEncode & "/") Then
                                        Call RecordVisit(webApplication, _logReader, _fieldMap)

                                    End If
                                End If

                            End If
                        End If

                    Else
                        ' Every record is passed on here, and ProcessLine2 picks out those it
                        ' reports.
                        Call ProcessLine2(webApplication, _logReader, _fieldMap)

                    End If
                    _logReader.ReadLogRecord()
                Loop
                ' The flag is cleared after a normal close so that Finally does not close the file
                ' a second time.
                _logReader.CloseLogFiles(IISLog.IOMode.ForReading)
                logOpened = False

            End If

        Catch ex As Exception
            ' An exception ends only this file; the caller goes on to the next file.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessFile()", ex.Message)
        Finally
            If logOpened Then
                _logReader.CloseLogFiles(IISLog.IOMode.ForReading)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one report row when the current log record's query names an item under the current
    ''' list. It reads the record from _logReader, not from its OBJ and colEntries arguments.
    ''' </summary>
    Private Sub ProcessLine2(ByVal webApplication As SPWebApplication, ByVal OBJ As Object, ByVal colEntries As Object)
        On Error GoTo errhand

        Dim absoluteListURL As String = Nothing
        Dim ListURLZone As SPUrlZone = FindUrlZone(_siteUrl)

        Const strArg As String = "owsfileref="

        Dim tempURIQuery As String
        Dim listWeb As SPWeb = Nothing
        Dim listWebUrl As String
        Dim _queryStrings() As String

        ' Only records with a user name whose query contains "owsfileref=", in any case, are
        ' looked at.
        If InStr(LCase(_logReader.URIQuery), strArg) > 0 And Not IsNothing(_logReader.UserName) Then

            tempURIQuery = _logReader.URIQuery
            _queryStrings = Split(tempURIQuery, "&")
            Dim queryIndex As Integer
            'Get the referring URI to the slicer from the querystring
            For queryIndex = 0 To UBound(_queryStrings)
                If InStr(LCase(_queryStrings(queryIndex)), strArg) > 0 Then
                    ' Mid$ from position 12 drops the 11 characters of "owsfileref=", so the part
                    ' is taken to start with that key. If several parts match, the last one wins.
                    absoluteListURL = Mid$(_queryStrings(queryIndex), 12)

                End If
            Next
            '- Decode the referring URL
            absoluteListURL = SPEncode.UrlDecodeAsUrl(absoluteListURL)

            ' Only items under the current list's root folder are reported, not those under a
            ' longer folder name that starts with it.
            If (absoluteListURL & "/").StartsWith(_currentList.RootFolder.ServerRelativeUrl & "/") Then

                Dim webResponseUri As String = IIf(webApplication.GetResponseUri(ListURLZone).ToString().EndsWith("/"), webApplication.GetResponseUri(ListURLZone).ToString(), webApplication.GetResponseUri(ListURLZone).ToString() & "/")
                ' A leading "/" is removed, and the zone's response URI is put in front unless the
                ' path already starts with it (ignoring case). For example,
                ' "/sites/hr/Lists/Tasks/1_.000" becomes the response URI followed by
                ' "sites/hr/Lists/Tasks/1_.000".
                Dim _Tempstr As String = IIf(absoluteListURL.StartsWith("/"), Mid$(absoluteListURL, 2), absoluteListURL)
                ' Just setting up the Site collection URL where the Search action has to be performed
                If _Tempstr.ToLower().StartsWith(webApplication.GetResponseUri(ListURLZone).ToString.ToLower) Then
                    absoluteListURL = _Tempstr
                Else
                    absoluteListURL = webApplication.GetResponseUri(ListURLZone).ToString & _Tempstr
                End If

                listWeb = (New SPSite(absoluteListURL)).OpenWeb
                If Not listWeb Is Nothing Then
                    listWebUrl = listWeb.Url
                End If


                Dim dr As DataRow
                ' The row records the server set by GetListLastDeletedItems, the item URL, the log
                ' user, and the log time converted from UTC to the current web's regional time
                ' zone.
                dr = _reportTable.NewRow
                dr("Front-end Web Server") = Common.SharePointWebServerName
                dr("Item URL") = absoluteListURL
                dr("Deleted By") = _logReader.UserName
                dr("Deleted Date") = _currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(CDate(_logReader.DateTime))
                _reportTable.Rows.Add(dr)
                If Not dr Is Nothing Then
                    dr = Nothing
                End If

                ' The adapter is updated after every added row, so each row is saved as soon as it
                ' is found.
                _reportAdapter.Update(_reportTable)
            End If
        End If


        ' Reached even after an error above, because Resume Next carries on, so the opened web is
        ' always closed here, with the site it was opened from.
        If Not listWeb Is Nothing Then
            listWeb.Site.Dispose()
            listWeb.Close()
            listWeb.Dispose()
            listWeb = Nothing
        End If

        Exit Sub
errhand:
        ' After logging, Resume Next carries on from the statement after the failing one, which is
        ' how the closing block above is still reached.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessLine()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next
    End Sub

End Class
