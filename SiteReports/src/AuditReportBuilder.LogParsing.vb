' Scans the web server's IIS log folders for the report site's web application and turns log
' records into report output. GetListLastDeletedItemsInformation2 resolves log folders for every
' alternate URL and front-end server, then selects files by date. CollectLogDetails2 creates a log
' reader and a visitor dictionary for each selected file, and GetLogFiles2 and ProcessFile2 use
' them to walk that file's records. For the "List Visits" label, records whose request path lies
' under the list root go to WriteListVisitInfo; for other labels, ProcessLine2 turns each record
' into a report row. Shared fields such as the current server name in Common and the report date
' range in Common carry state between these steps.
Imports System.IO
Imports System.Globalization

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities

Imports Pelvera.Office.Application.Logging

Imports Pelvera.PELMEDOR

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Time-window choice read by ProcessFile2: "Last N Days", "Today", "Yesterday", "This Week",
    ''' "Last Week" or "Custom"; any other value leaves the previous Common report dates in force.
    ''' </summary>
    Dim _timeFilter As String
    ''' <summary>
    ''' Late-bound Scripting.Dictionary created anew for each log file in CollectLogDetails2 and
    ''' cleared afterwards, so visitor tracking never spans files.
    ''' </summary>
    Dim _visitorDictionary As Object
    ''' <summary>
    ''' Set to True before each file; GetLogFiles2 and the record loop in ProcessFile2 stop as soon
    ''' as it reads False.
    ''' </summary>
    Dim _keepProcessing As Boolean
    ''' <summary>
    ''' Set when an expected log folder is missing, so callers can tell the scan was incomplete.
    ''' </summary>
    Dim _hasPathErrors As Boolean


    ''' <summary>
    ''' Collects the report's log files for every alternate URL of the site's web application and
    ''' hands each file dated inside the report range to CollectLogDetails2, numbering the files in
    ''' the order they are found.
    ''' </summary>
    Private Sub GetListLastDeletedItemsInformation2()
        ' Any runtime error is logged by the handler at the end and execution resumes at the next
        ' statement, so one bad folder or file does not abort the scan.
        On Error GoTo ErrorHandler
        Dim startdatetime As DateTime
        Dim enddatetime As DateTime
        Dim ids As Int64
        Dim Files As String()
        Dim strFile As String
        Dim dictionary As Object
        Dim iCount As Integer
        Dim WebApp As Microsoft.SharePoint.Administration.SPWebApplication
        Dim strScope As String = ""
        dictionary = Nothing

        PerformanceLogMessage("Retrieving " & _reportLabel & " information for '" & _siteUrl & "'", 0)

        ' Exits if the flag is set to True.
        If CheckBackgroundThreadStop() Then
            Exit Sub
        End If
        ' The start and end bounds used below for choosing files come from this shared helper.
        CommonFunctions.FindStartAndEndDate(startdatetime, enddatetime)
        iCount = 0

        ' If no web application matches the site URL, the method ends without scanning or
        ' resetting the path error state.
        WebApp = SPWebApplication.Lookup(New Uri(_siteUrl))
        If WebApp IsNot Nothing Then
            Dim oZoneList As SPAlternateUrlCollection
            oZoneList = WebApp.AlternateUrls()
            Dim oAltURL As SPAlternateUrl
            Dim oURLZone As SPUrlZone
            Dim mysAppWebUrl As String
            Dim IISLogFilePathTable As DataTable
            ' Holds "server|lowercase folder" keys across all alternate URLs, so a folder shared
            ' by several zones is scanned only once per server.
            Dim processedScopes As New ArrayList
            ' The missing-path list and the error flag are reset once, before the alternate
            ' URLs are walked, so after the loop they describe every URL.
            If pathsNotFound.Count > 0 Then
                pathsNotFound.Clear()
            End If
            _hasPathErrors = False

            For Each oAltURL In oZoneList
                oURLZone = CommonFunctions.FindUrlZone(oAltURL.Uri.ToString())
                mysAppWebUrl = WebApp.GetResponseUri(oURLZone).ToString
                IISLogFilePathTable = New DataTable("IISLogFilePathTable")
                ' Fills the table with one row for each front-end server and IIS log directory for
                ' this zone's response URL; ids, as it stands after this call, picks the W3SVC
                ' site folder below.
                CommonFunctions2.LoadIisLogFilesPath(mysAppWebUrl, IISLogFilePathTable, ids)

                If IISLogFilePathTable.Rows.Count > 0 Then
                    ' Merges rows by server name, joining each server's directories with "|", so
                    ' every server is visited once with all of its directories.
                    Dim oFroneEndServerList As New Hashtable
                    Dim LogDirectoryPath As String = ""
                    Dim ServerName As String = ""
                    For Each row As DataRow In IISLogFilePathTable.Rows
                        ServerName = CType(row.Item("Front-end Web Server"), String)
                        LogDirectoryPath = CType(row.Item("IIS log directory"), String)
                        If oFroneEndServerList.ContainsKey(ServerName) Then
                            LogDirectoryPath = oFroneEndServerList.Item(ServerName).ToString & "|" & LogDirectoryPath
                            oFroneEndServerList.Remove(ServerName)
                            oFroneEndServerList.Add(row.Item("Front-end Web Server"), LogDirectoryPath)
                        Else
                            oFroneEndServerList.Add(row.Item("Front-end Web Server"), LogDirectoryPath)
                        End If
                        ServerName = ""
                        LogDirectoryPath = ""
                    Next row
                    For Each Server As Object In oFroneEndServerList.Keys
                        Common.SharePointWebServerName = ""
                        ' ProcessLine2 copies this shared value into each report row, so it must
                        ' be set before that server's files are processed.
                        Common.SharePointWebServerName = Server.ToString
                        Dim strPath As String = oFroneEndServerList(Server).ToString
                        Dim arrCols() As String = strPath.Split("|"c)
                        ' Sort the Array elements.
                        Array.Sort(arrCols)
                        Dim WebSiteIISLogdatabyW3Svc As New ArrayList

                        ' A directory already naming the site folder is used as is; otherwise the
                        ' site folder is appended. With ids 3, "D:\Logs" becomes "D:\Logs\W3SVC3",
                        ' while "D:\Logs\W3SVC3" stays unchanged, since the test ignores case.
                        For i As Integer = 0 To arrCols.Length - 1
                            strScope = ""
                            Dim strFldName As String = arrCols(i)

                            If LCase(strFldName).Contains(LCase("W3SVC" & ids)) Then
                                strScope = strFldName
                            Else

                                strScope = Path.Combine(strFldName, "W3SVC" & ids)
                            End If
                            ' Lowercased paths let two entries that differ only in case count as
                            ' one folder.
                            If WebSiteIISLogdatabyW3Svc.Contains(LCase(strScope)) = False AndAlso processedScopes.Contains(Server.ToString & "|" & LCase(strScope)) = False Then
                                If Directory.Exists(strScope) = True Then
                                    WebSiteIISLogdatabyW3Svc.Add(LCase(strScope))
                                    processedScopes.Add(Server.ToString & "|" & LCase(strScope))
                                    Files = Directory.GetFiles(strScope)
                                    If Files IsNot Nothing Then
                                        For Each currentFile As String In Files
                                            ' A stop request leaves only this folder's file loop;
                                            ' any later folder re-enters the loop and leaves again
                                            ' at its first file.
                                            If CheckBackgroundThreadStop() = True Then
                                                Exit For
                                            End If
                                            strFile = currentFile
                                            Dim logfilecreadate As Date = File.GetCreationTime(strFile)
                                            Dim logfileupdatedate As Date = File.GetLastWriteTime(strFile)
                                            ' Every file's last write time is recorded, whether or
                                            ' not it falls in the range.
                                            Common.ListToDate.Add(logfileupdatedate)
                                            ' A file qualifies if either its creation or its last
                                            ' write time lies inside the inclusive range, so a
                                            ' file created before the start but written inside the
                                            ' range is still read.
                                            If (((logfilecreadate >= startdatetime And logfilecreadate <= enddatetime) Or (logfileupdatedate <= enddatetime And logfileupdatedate >= startdatetime))) Then
                                                iCount = iCount + 1
                                                ' iCount counts only qualifying files across all
                                                ' servers and zones; the third qualifying file is
                                                ' passed as file number 3 for the progress text.
                                                CollectLogDetails2(WebApp, strFile, dictionary, CInt(ids), iCount)
                                            End If
                                        Next currentFile
                                        Files = Nothing
                                    Else
                                        _hasPathErrors = True
                                        uRLofPathsNotexits.Add(strScope)
                                    End If
                                Else
                                    ' A missing folder is logged and recorded once in
                                    ' pathsNotFound, and the scan goes on with the next folder.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListLastDeletedItemsInformation()", "The path specified " & strScope & " does not exist.")
                                    _hasPathErrors = True
                                    If pathsNotFound.Contains(strScope) = False Then
                                        pathsNotFound.Add(strScope)
                                    End If
                                End If
                            End If
                        Next
                        WebSiteIISLogdatabyW3Svc = Nothing
                        arrCols = Nothing
                    Next Server
                    oFroneEndServerList = Nothing
                End If
                IISLogFilePathTable = Nothing
            Next oAltURL
        End If
        Exit Sub
' Logs the error number and text with the web URL, then resumes after the failing statement.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListLastDeletedItemsInformation()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns a file's size in megabytes as text in parentheses, rounded to two decimals and never
    ''' below 1. If the file cannot be read, it logs the error and returns an empty string.
    ''' </summary>
    Private Function CalculateSizeOfLogFile2(ByVal strFilePath As String) As String
        Try
            Dim info As New FileInfo(strFilePath)
            Dim len As Double = info.Length
            ' 3,670,016 bytes give 3.5, so " (3.5 MB)"; 524,288 bytes give 0.5, which is raised to
            ' 1, so " (1 MB)".
            len = CDbl(Format(len / (1024 * 1024), "#.00"))
            If len < 1 Then len = 1
            Return " (" & len.ToString & " MB)"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CalculateSizeOfLogFile()", ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Prepares the per-file state (COM IIS log reader, fresh visitor dictionary, keep-going flag),
    ''' runs GetLogFiles2 on the path, then drops both objects.
    ''' </summary>
    Private Sub CollectLogDetails2(ByVal SPWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal logFilePath As String, ByVal dictionary As Object, ByVal Ids As Integer, Optional ByVal fileNumber As Integer = 0)
        On Error GoTo ErrorHandler
        Dim ScriptObjectClass1 As Object = CreateObject("MSWC.IISLog", "")
        _logReader = ScriptObjectClass1
        _visitorDictionary = CreateObject("Scripting.Dictionary", "")
        _keepProcessing = True
        ' The dictionary argument is passed on unchanged; record handling uses _visitorDictionary
        ' instead.
        GetLogFiles2(SPWebApp, logFilePath, dictionary, Ids, fileNumber)
        _logReader = Nothing
        _visitorDictionary = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectLogDetails()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Accepts either one log file or a folder. For a folder, it processes each "*.Log" file in it
    ''' with the same file number and stops early once _keepProcessing turns False.
    ''' </summary>
    Private Sub GetLogFiles2(ByVal SPWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal logFilePath As String, ByVal dictionary As Object, ByVal Ids As Integer, Optional ByVal fileNumber As Integer = 0)
        On Error GoTo ErrorHandler
        Dim files(), file As String
        If System.IO.File.Exists(logFilePath) Then
            ProcessFile2(SPWebApp, logFilePath, dictionary, Ids, fileNumber)

        Else
            files = Directory.GetFiles(logFilePath, "*.Log")
            For Each file In files
                ProcessFile2(SPWebApp, file, dictionary, Ids, fileNumber)
                If _keepProcessing = False Then
                    Exit For
                End If
            Next
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetLogFiles()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Decides whether a log file's last write date lies in the selected window and, if it does,
    ''' reads every record through the COM reader. For the "List Visits" label, a record goes to
    ''' WriteListVisitInfo when its path and date match; for other labels, every record goes to
    ''' ProcessLine2.
    ''' </summary>
    Private Sub ProcessFile2(ByVal SPWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal logFile As String, ByVal dictionary As Object, ByVal Ids As Integer, Optional ByVal fileNumber As Integer = 0)
        Dim logOpened As Boolean = False
        Try

            Dim classi As New WebApplicationReport
            ' Total used only in the "n of total" progress text.
            Dim Numberoflogfilesnumber As Integer = classi.CountLogFiles(SPWebApp)
            Dim recordcount As Integer = 0
            Dim selecteddayscount As Double = 0.0
            Dim modifieddate As Double = 0.0
            Dim validdaterange As Boolean = False

            Dim logfilename As String = Mid(logFile, InStrRev(logFile, "\") + 1)
            If _timeFilter = "Last N Days" Then

                If Not _daysRangeLocked AndAlso Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
                Dim todaysdatetime As Date = Date.UtcNow
                Dim todaysdate As Date = todaysdatetime.Date
                Dim logfilemodifieddatetime As Date = Directory.GetLastWriteTimeUtc(logFile)
                ' Whole-day difference in UTC: with _reportDays 7 and today the 10th, a file last
                ' written on the 3rd (7 days) is read, one from the 2nd (8 days) is skipped.
                If todaysdate.Subtract(logfilemodifieddatetime.Date).Days <= _reportDays Then
                    validdaterange = True
                End If

            Else

                ' Each named window writes its bounds into Common.ReportStartDate and
                ' ReportEndDate, which the per-record check below also reads.
                If _timeFilter = "Today" Then

                    Common.ReportStartDate = Date.Now.Date
                    ' The end is one second before the next midnight, so the window covers the
                    ' whole day through 23:59:59.
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                ElseIf _timeFilter = "Yesterday" Then

                    Common.ReportStartDate = Date.Now.Date.AddDays(-1)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                ElseIf _timeFilter = "This Week" Then

                    Common.ReportStartDate = Now.Date
                    Dim regionalWeekFirstDay As Object = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    ' Walks back one day at a time to the culture's first weekday; on a Wednesday
                    ' in a culture that starts weeks on Sunday, this takes three steps.
                    While Common.ReportStartDate.DayOfWeek <> regionalWeekFirstDay
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                    End While
                    Common.ReportEndDate = Date.Now

                ElseIf _timeFilter = "Last Week" Then

                    Common.ReportStartDate = Now.Date
                    Dim regionalWeekFirstDay As Object = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    While Common.ReportStartDate.DayOfWeek <> regionalWeekFirstDay
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                    End While
                    ' Moves back one more week; the end is that start plus seven days minus one
                    ' second.
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                    Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)

                ElseIf _timeFilter = "Custom" Then
                    Common.ReportStartDate = _customStartDate
                    Common.ReportEndDate = _customEndDate
                End If
                ' Compares the file's UTC last write date at midnight with the bounds, so a file
                ' written any time on the end day still passes for "Today".
                If Directory.GetLastWriteTimeUtc(logFile).Date >= Common.ReportStartDate And Directory.GetLastWriteTimeUtc(logFile).Date <= Common.ReportEndDate Then
                    validdaterange = True
                End If
            End If
            'check log file written datetime is in specified date.
            If validdaterange = True Then
                Dim logFilename1 As String = ""
                Try
                    Dim logFilenames As String() = logFile.Split("\"c)

                    logFilename1 = CStr(logFilenames.GetValue(logFilenames.Length - 1))
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessFile()", ex.Message)
                End Try

                ' Opens the file as W3C extended format for site id Ids; logOpened lets the
                ' Finally block close it if a read fails or the stop check exits early.
                _logReader.OpenLogFile(logFile, IISLog.IOMode.ForReading, "W3SVC", Ids, "W3C Extended Log File Format")
                logOpened = True
                ' The first record is read before the loop and each later one at the loop's end,
                ' so AtEndOfLog is tested before any record is used.
                _logReader.ReadLogRecord()
                While Not _logReader.AtEndOfLog() And _keepProcessing
                    If CheckBackgroundThreadStop() Then
                        Exit Sub
                    End If
                    If _reportLabel = "List Visits" Then
                        ' Apply the decimal format.
                        Dim numberFormat As NumberFormatInfo = New CultureInfo(CultureInfo.CurrentCulture.Name, False).NumberFormat
                        ' Copies the culture's number format with zero decimals, so "n" prints
                        ' whole numbers with group separators, for example 12345 as "12,345" in
                        ' en-US.
                        numberFormat.NumberDecimalDigits = 0

                        recordcount = recordcount + 1
                        ' Without marquee text the message carries an extra blank line before the
                        ' record count.
                        If String.IsNullOrEmpty(_marqueeText) Then
                            PerformanceLogMessage("Processing " & logFilename1 & " (" & fileNumber.ToString("n", numberFormat) & " of " & Numberoflogfilesnumber.ToString("n", numberFormat) & ")..." & vbCrLf & vbCrLf & recordcount.ToString("n", numberFormat) & " log entries processed in this file so far.", 0)
                        Else
                            PerformanceLogMessage("Processing " & logFilename1 & " (" & fileNumber.ToString("n", numberFormat) & " of " & Numberoflogfilesnumber.ToString("n", numberFormat) & ")..." & vbCrLf & recordcount.ToString("n", numberFormat) & " log entries processed in this file so far.", 0)
                        End If
                        Dim UserName As String
                        Dim URIstem As String = ""
                        Dim DeletedDateTime As Date
                        Dim DeletedDate As Date
                        Dim ListUrlformWhereDeleted As String = ""
                        UserName = ""
                        If Not _logReader.UserName Is Nothing Then UserName = _logReader.UserName.ToString
                        ' Records with no user name are skipped in visit counting.
                        If Not String.IsNullOrEmpty(UserName) Then
                            If Not _logReader.URIStem Is Nothing Then URIstem = _logReader.URIStem.ToString
                            If _list IsNot Nothing Then
                                ListUrlformWhereDeleted = _list.RootFolder.ServerRelativeUrl
                            End If
                            DeletedDateTime = CDate(_logReader.DateTime)
                            DeletedDate = DeletedDateTime.Date

                            If Common.ReportDaysOptionSelected Then
                                Dim todaysdatetime As Date = Date.UtcNow
                                Dim todaysdate As Date = todaysdatetime.Date
                                ' A visit counts only when the URL-decoded request path is the
                                ' list's root folder URL or under it and falls inside the day
                                ' window.
                                If todaysdate.Subtract(DeletedDate).Days <= _reportDays AndAlso Not IsNothing(UserName) AndAlso (System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(URIstem, True))).ToString & "/").StartsWith(ListUrlformWhereDeleted & "/") Then
                                    WriteListVisitInfo(SPWebApp, _logReader, _visitorDictionary)
                                End If

                            ElseIf DeletedDate >= Common.ReportStartDate And DeletedDate <= Common.ReportEndDate AndAlso (System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(URIstem, True))).ToString & "/").StartsWith(ListUrlformWhereDeleted & "/") Then
                                WriteListVisitInfo(SPWebApp, _logReader, _visitorDictionary)
                            End If
                        End If
                    Else
                        ' Every other report label passes each record on without date or path
                        ' filtering here.
                        ProcessLine2(SPWebApp, _logReader, _visitorDictionary)
                    End If
                    _logReader.ReadLogRecord()
                End While
                _logReader.CloseLogFiles(IISLog.IOMode.ForReading)
                logOpened = False
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessFile()", ex.Message)
        Finally
            If logOpened Then
                ' Closes the log only if it is still open, after an exception or an early exit
                ' from the loop.
                _logReader.CloseLogFiles(IISLog.IOMode.ForReading)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Turns one log record whose query names a file reference under the report list into a report
    ''' row with server, item URL, user and local time, then saves the row at once.
    ''' </summary>
    Private Sub ProcessLine2(ByVal SPWebApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal log As Object, ByVal dictionary As Object)

        Dim i As Integer
        On Error GoTo ErrorHandler
        Dim fname As String = Nothing
        Dim web As Microsoft.SharePoint.SPWeb = Nothing
        Dim site As SPSite = Nothing
        Dim siteUrl As String
        Dim webUrl As String
        Dim temp As String
        ' Only records whose query holds "owsfileref=" in any letter case and that have a user
        ' name are considered.
        If InStr(LCase(_logReader.URIQuery), "owsfileref=") > 0 And Not IsNothing(_logReader.UserName) Then
            Dim query As String = CStr(_logReader.URIQuery)
            Dim querystringsplitsntimes() As String = Split(query, "&")
            For i = 0 To UBound(querystringsplitsntimes)
                If InStr(LCase(querystringsplitsntimes(i)), "owsfileref=") > 0 Then
                    ' Mid from position 12 skips the 11 characters of "owsfileref=". If the
                    ' parameter appears more than once, the last one wins; the value is
                    ' URL-decoded next.
                    fname = Mid(querystringsplitsntimes(i), 12)
                End If
            Next
            fname = SPEncode.UrlDecodeAsUrl(fname)
            Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
            If (fname & "/").StartsWith(_list.RootFolder.ServerRelativeUrl & "/") Then
                siteUrl = CStr(IIf(SPWebApp.GetResponseUri(zone).ToString.EndsWith("/"), SPWebApp.GetResponseUri(zone).ToString, SPWebApp.GetResponseUri(zone).ToString & "/"))
                webUrl = CStr(IIf(fname.StartsWith("/"), Mid(fname, 2), fname))
                If webUrl.ToLower.StartsWith(SPWebApp.GetResponseUri(zone).ToString.ToLower) Then
                    fname = webUrl
                Else
                    fname = SPWebApp.GetResponseUri(zone).ToString & webUrl
                End If

                ' Opens the site and web for the item URL; both are closed and disposed in the
                ' block below.
                site = New SPSite(fname)
                web = site.OpenWeb
                If Not web Is Nothing Then
                    temp = web.Url
                End If
                Dim objectTaskDataRow As DataRow = _reportTable.NewRow()
                objectTaskDataRow("Front-end Web Server") = Common.SharePointWebServerName
                objectTaskDataRow("Item URL") = fname
                objectTaskDataRow("Deleted By") = _logReader.UserName
                ' The log time is treated as UTC and converted to the report web's regional time
                ' zone.
                objectTaskDataRow("Deleted Date") = _web.RegionalSettings.TimeZone.UTCToLocalTime(CDate(_logReader.DateTime))
                _reportTable.Rows.Add(objectTaskDataRow)
                If objectTaskDataRow IsNot Nothing Then
                    objectTaskDataRow = Nothing
                End If
                ' The adapter writes the table after every added row, so rows are stored as they
                ' are found and not in one batch.
                _reportAdapter.Update(_reportTable)
            End If
        End If
        ' Because On Error uses Resume Next, execution still reaches this block after a
        ' failure above, so the opened web and its site are always closed and disposed.
        If Not web Is Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        If Not site Is Nothing Then
            site.Dispose()
            site = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' Logs the failure and resumes at the next statement, which still leads to the disposal
        ' block.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessLine()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next
    End Sub
End Class
