' Builds the page-usage report for a SharePoint web application from IIS W3C logs.
' GetWebApplicationPageUsageInformation2 walks each distinct URL zone of the web application. It
' groups the IIS log directories returned for that zone by front-end server, and hands each log
' file whose creation or last-write time falls in the report range to ProcessLogDetails.
' ProcessFile3 and ProcessLine3 turn .aspx requests that carry a user name into rows of
' _reportTable and push each row to the database at once through _reportAdapter.
' Common.SharePointWebServerName is set per server before its files are read, and the row builders
' copy it into every row, so that order must be kept.
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports System.Web
Imports Microsoft.SharePoint.Administration
Imports System.IO
Imports Pelvera.Office.Application.UI
Imports Pelvera.PELMEDOR

Partial Public Class WebApplicationReport
    Implements IPermissionReporter

    ''' <summary>
    ''' Selected report period, compared in ProcessFile3 against the literal names "Last N Days",
    ''' "Today", "Yesterday", "This Week", "Last Week" and "Custom"; any other value leaves
    ''' Common.ReportStartDate and ReportEndDate as they were.
    ''' </summary>
    Private _reportPeriod As String
    ''' <summary>
    ''' Range copied into Common.ReportStartDate and ReportEndDate only when the period is "Custom".
    ''' </summary>
    Private _customStartDate, _customEndDate As Date
    ''' <summary>
    ''' Set when a log directory is missing or empty; within this file it is set and never cleared.
    ''' </summary>
    Private _missingLogPath As Boolean

#Region "Web Application"

#Region " Full File Processing "

    ' Function       :    ProcessFile3
    ' Description    :    Parse through a complete log file, rejecting any lines we don't want 
    '                     and writing out those that we do want to process.

    Private Sub ProcessFile3(ByRef webApp As SPWebApplication, ByRef logFilePath As String, ByRef logDirectory As Object, _
                             ByRef siteId As Integer, Optional ByRef fileIndex As Integer = 0, Optional ByVal fileCount As Integer = 0, _
                             Optional ByVal statusEventSource As TaskRunnerStatusUpdateEventSource = Nothing)

        ' With On Error and Resume Next, a failing statement is logged and execution continues at
        ' the next statement, so one bad log record does not stop the rest of the file.
        On Error GoTo ErrorHandler


        Dim processThisFile As Boolean = False
        ' Raised only around OpenLogFile so the error handler can tell an open failure from a
        ' failure while reading.
        Dim Opening As Boolean = False


        Dim pathParts() As String
        Dim lineCount As Integer
        Dim fileName As String = ""
        lineCount = 0


        Dim pathText As String = logFilePath
        pathParts = pathText.Split("\")

        ' Last path segment, used only in the progress message.
        fileName = pathParts.GetValue(pathParts.Length - 1)

        ' Zone resolved from _siteUrl, so the Web Application and Site URL columns of every row
        ' come from that zone's response URI.
        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)

        If _reportPeriod = "Last N Days" Then

            ' The day count is refreshed from Common only while the date range is not yet
            ' initialized and Common reports a change.
            If Not _dateRangeInitialized Then

                If Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
            End If
            ' Whole-day age of the file by UTC date; e.g. a file last written 3 days ago passes
            ' when _reportDays is 7, and one written 8 days ago is skipped.
            If Date.UtcNow.Date.Subtract(IO.Directory.GetLastWriteTimeUtc(logFilePath).Date).Days <= _reportDays Then
                processThisFile = True
            End If

        Else

            ' Today and Yesterday span midnight to 23:59:59 of that day: the start plus one day
            ' minus one second.
            If _reportPeriod = "Today" Then
                Common.ReportStartDate = Date.Now.Date()
                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
            ElseIf _reportPeriod = "Yesterday" Then
                Common.ReportStartDate = Date.Now.Date().AddDays(-1)
                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
            ElseIf _reportPeriod = "This Week" Then
                ' Steps back one day at a time to the current culture's first day of the week; the
                ' range then runs to the present moment.
                Common.ReportStartDate = Now().Date
                Dim firstDayOfWeek As Object
                firstDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While Not Common.ReportStartDate.DayOfWeek = firstDayOfWeek
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                End While
                Common.ReportEndDate = Date.Now()
            ElseIf _reportPeriod = "Last Week" Then
                Common.ReportStartDate = Now().Date
                Dim firstDayOfWeek As Object
                firstDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While Not Common.ReportStartDate.DayOfWeek = firstDayOfWeek
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                End While
                ' Once this week's first day is reached, moving back 7 days gives last week's
                ' first day; e.g. on a Wednesday with Sunday as first day, start goes back 3 days
                ' then 7 more, and the end is the following Saturday at 23:59:59.
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
            ElseIf _reportPeriod = "Custom" Then
                Common.ReportStartDate = _customStartDate
                Common.ReportEndDate = _customEndDate
            End If

            ' Inclusive check of the file's UTC last-write date against the range set above.
            If IO.Directory.GetLastWriteTimeUtc(logFilePath).Date >= Common.ReportStartDate And IO.Directory.GetLastWriteTimeUtc(logFilePath).Date <= Common.ReportEndDate Then
                processThisFile = True
            End If
        End If

        If processThisFile Then
            ' Text after the last backslash, kept in a shared field.
            _currentLogFileName = Mid(logFilePath, InStrRev(logFilePath, "\") + 1)
            Opening = True
            ' If opening fails, the handler clears processThisFile and Resume Next carries on at
            ' the following lines, so the loop condition below is already false.
            _iisLogReader.OpenLogFile(logFilePath, IISLog.IOMode.ForReading, "W3SVC", siteId, "W3C Extended Log File Format")
            Opening = False
            ' Primes the first record so AtEndOfLog is meaningful on the first loop test; each
            ' pass ends by reading the next record.
            _iisLogReader.ReadLogRecord()
            ' Also stops when _continueReading is cleared, or when processThisFile was cleared by
            ' an open failure.
            Do While processThisFile AndAlso (Not _iisLogReader.AtEndOfLog) And _continueReading

                If IsCancelled() Then
                    ' Cancellation closes the reader before returning so the file is not left
                    ' open.
                    _iisLogReader.CloseLogFiles(IISLog.IOMode.ForReading)
                    Exit Sub
                End If
                lineCount += 1
                ' Only .aspx page requests with a user name are kept; other records are counted
                ' but add no row.
                If CommonFunctions2.ReplaceDbNullValue(_iisLogReader.URIStem, True).ToString().EndsWith(".aspx") And Not IsNothing(_iisLogReader.UserName) Then
                    Dim newRow As DataRow = _reportTable.NewRow()
                    If webApp.IsAdministrationWebApplication Then
                        ' The administration web application gets a name derived from its response
                        ' URL; other web applications use their persisted object name.
                        newRow("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(urlZone).ToString())
                    Else
                        newRow("Web Application") = CType(webApp, SPPersistedObject).Name
                    End If

                    newRow("Front-end Web Server") = Common.SharePointWebServerName
                    newRow("Site URL") = CType(webApp.GetResponseUri(urlZone).ToString, String)

                    ' URL-decoded so encoded characters in the stem appear readable, e.g. %20
                    ' becomes a space.
                    newRow("Page URL") = HttpUtility.UrlDecode(CType(CommonFunctions2.ReplaceDbNullValue(_iisLogReader.URIStem, True), String))
                    newRow("User") = CommonFunctions2.ReplaceDbNullValue(_iisLogReader.UserName, False)
                    newRow("Client IP Address") = CommonFunctions2.ReplaceDbNullValue(_iisLogReader.ClientIP.ToString(), False)

                    ' Log time is converted to local time before it is stored.
                    newRow("Visited Date") = CommonFunctions2.ReplaceDbNullValue(_iisLogReader.DateTime.ToLocalTime(), False)

                    _reportTable.Rows.Add(newRow)
                    If (Not newRow Is Nothing) Then
                        newRow = Nothing
                    End If

                    ' Each row is written to the database right away and then cleared, so
                    ' _reportTable holds at most one pending row and memory does not grow with log
                    ' size.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' Copy of the current culture's number format with zero decimals, so "n" adds
                    ' group separators only; e.g. 12345 shows as 12,345 under en-US.
                    Dim numberFormat As System.Globalization.NumberFormatInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, False).NumberFormat()
                    numberFormat.NumberDecimalDigits = 0
                    ' Progress goes to UpdateProgressStatus when there is no marquee text,
                    ' otherwise to the event source passed in.
                    If String.IsNullOrEmpty(_marqueeText) Then
                        UpdateProgressStatus("Retrieving " + _reportName + " information for '" + CType(webApp, SPPersistedObject).Name + "'" + vbNewLine + lineCount.ToString("n", numberFormat) + " log entries processed in " + fileName + " (" + fileIndex.ToString("n", numberFormat) + " of " + fileCount.ToString("n", numberFormat) + ") so far.", 0)
                    Else
                        statusEventSource.OnTaskRunnerStatusUpdate("Retrieving " + _reportName + " information for '" + CType(webApp, SPPersistedObject).Name + "'" + vbNewLine + lineCount.ToString("n", numberFormat) + " log entries processed in " + fileName + " (" + fileIndex.ToString("n", numberFormat) + " of " + fileCount.ToString("n", numberFormat) + ") so far.", 0)
                    End If
                End If
                _iisLogReader.ReadLogRecord()
            Loop

            _iisLogReader.CloseLogFiles(IISLog.IOMode.ForReading)

        End If
        Exit Sub

ErrorHandler:
        ' Logged under the name ProcessFile().
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "ProcessFile()", Err.Number & vbTab & Err.Description)
        ' A file that cannot be opened is skipped rather than read.
        If Opening Then processThisFile = False
        Resume Next

    End Sub

#End Region

#Region " Record-By-Record Processing"

    ' Function       :    ProcessLine3
    ' Description    :    Process IIS log line.

    Private Sub ProcessLine3(ByVal webApp As SPWebApplication, ByVal logRecord As Object, ByVal context As Object)

        ' Handles one record, filtering and writing it the same way as the loop in ProcessFile3
        ' and reading every field from _iisLogReader's current record; errors are logged and
        ' execution resumes at the next statement.
        On Error GoTo ErrorHandler

        ' A cancelled run drops the record without writing it.
        If IsCancelled() Then
            Exit Sub
        End If

        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)

        If CommonFunctions2.ReplaceDbNullValue(_iisLogReader.URIStem, True).ToString().EndsWith(".aspx") And Not IsNothing(_iisLogReader.UserName) Then

            Dim newRow As DataRow = _reportTable.NewRow()
            If webApp.IsAdministrationWebApplication Then
                newRow("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(urlZone).ToString())
            Else
                newRow("Web Application") = CType(webApp, SPPersistedObject).Name
            End If

            newRow("Front-end Web Server") = Common.SharePointWebServerName
            newRow("Site URL") = CType(webApp.GetResponseUri(urlZone).ToString, String)

            newRow("Page URL") = HttpUtility.UrlDecode(CType(CommonFunctions2.ReplaceDbNullValue(_iisLogReader.URIStem, True), String))
            newRow("User") = CommonFunctions2.ReplaceDbNullValue(_iisLogReader.UserName, False)
            newRow("Client IP Address") = CommonFunctions2.ReplaceDbNullValue(_iisLogReader.ClientIP.ToString(), False)

            newRow("Visited Date") = CommonFunctions2.ReplaceDbNullValue(_iisLogReader.DateTime.ToLocalTime(), False)

            _reportTable.Rows.Add(newRow)
            If (Not newRow Is Nothing) Then
                newRow = Nothing
            End If

            ' Written and cleared at once, as in ProcessFile3.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

        End If
        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "ProcessLine()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

#End Region

    ' Function       :    CalculateSizeOfLogFile3
    ' Description    :    Get the size of a log file in MB.

    Private Function CalculateSizeOfLogFile3(ByVal logFilePath As String) As String
        ' Bytes are divided by 1048576 (bytes per MB) and rounded to two decimals through a format
        ' string, and anything under 1 MB is reported as 1; e.g. 3,670,016 bytes gives " of Size
        ' 3.5 MB", while 524,288 bytes gives 0.5, which is raised to 1.
        Try
            Dim fileInfo As New IO.FileInfo(logFilePath)
            Dim sizeInMb As Double = fileInfo.Length
            sizeInMb = CDbl(Format(sizeInMb / 1048576.0, "#.00"))
            If sizeInMb < 1 Then
                sizeInMb = 1
            End If
            Return " of Size " + sizeInMb.ToString() + " MB"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "CalculateSizeOfLogFile()", ex.Message)
        End Try
        ' Reached only after an error, which yields an empty string.
        Return String.Empty
    End Function


#Region "Start point of Report Generation"

    'Function       :   GetWebApplicationPageUsageInformation2
    'Description    :   Get the Page usage information information in SharePoint from log file

    Public Sub GetWebApplicationPageUsageInformation2(ByVal webApp As SPWebApplication, Optional ByVal statusUpdater As ProcessStatusUpdater = Nothing, Optional ByVal statusEventSource As TaskRunnerStatusUpdateEventSource = Nothing)

        Dim endDate As Date
        Dim logFiles() As String
        Dim logFilePath As String
        Dim logDirectory As Object
        Dim startDate As Date
        Dim directoryPath As String
        Dim siteId As Long
        Dim responseUrl As String
        Dim logFileCount, fileIndex As Integer
        Dim zones As List(Of SPUrlZone)
        Dim alternateUrl As SPAlternateUrl
        Dim logPathTable As DataTable
        Dim serverDirectories As Hashtable
        Dim directories, serverName As String
        Dim row As DataRow
        Dim serverKey As Object
        Dim directoryList() As String
        Dim processedDirectories As ArrayList
        Dim index As Integer
        Dim baseDirectory, logFile As String
        Dim creationTime, lastWriteTime As Date
        Dim fileSize As String

        Try
            directoryPath = ""
            logDirectory = Nothing

            ' The report URL defaults to this report's site URL when none was set.
            If Common.GReportURL = "" Then
                Common.GReportURL = _siteUrl
            End If

            ' Fills startDate and endDate by reference; they bound which files are handed on
            ' below.
            CommonFunctions.FindStartAndEndDate(startDate, endDate)

            If (Not statusUpdater Is Nothing) Then
                _statusUpdater = statusUpdater
            End If

            ' The event source is stored only when marquee text is in use, matching how
            ' ProcessFile3 chooses its progress target.
            If _marqueeText <> "" Then
                _statusEventSource = statusEventSource
            End If

            If Not webApp Is Nothing Then

                zones = New List(Of SPUrlZone)
                ' Total used as the "of N" count in progress messages, while fileIndex counts only
                ' files that pass the date test, so the index can end below the total.
                logFileCount = CountLogFiles(webApp)
                fileIndex = 0

                '--To get the Log files from each Web Application Specified in the Generate Report Dialog Box(eg. "Team Site", "My Site", "Central Administration", "Search Server" Web Applications etc.)--
                For Each alternateUrl In webApp.AlternateUrls

                    ' Several alternate URLs can share a zone; the list makes each zone's logs be
                    ' read once.
                    If Not zones.Contains(alternateUrl.UrlZone) Then
                        zones.Add(alternateUrl.UrlZone)
                        Try
                            responseUrl = webApp.GetResponseUri(alternateUrl.UrlZone).ToString

                            logPathTable = New DataTable("IISLogFilePathTable")
                            ' Fills the table with front-end server and IIS log directory rows for
                            ' the response URL; siteId, passed alongside, is used below to build
                            ' the W3SVC folder name.
                            CommonFunctions2.LoadIisLogFilesPath(responseUrl, logPathTable, siteId)

                            If logPathTable.Rows.Count > 0 Then
                                serverDirectories = New Hashtable
                                directories = ""
                                serverName = ""
                                For Each row In logPathTable.Rows
                                    serverName = row.Item("Front-end Web Server")
                                    directories = row.Item("IIS log directory")

                                    ' Directories for the same server are joined with "|": rows
                                    ' (WFE1, C:\logs) and (WFE1, D:\logs) give WFE1 mapped to
                                    ' "C:\logs|D:\logs".
                                    If serverDirectories.ContainsKey(serverName) Then
                                        directories = serverDirectories(serverName).ToString + "|" + directories
                                        serverDirectories.Remove(serverName)
                                        serverDirectories.Add(row.Item("Front-end Web Server"), directories)
                                    Else
                                        serverDirectories.Add(row.Item("Front-end Web Server"), directories)
                                    End If
                                    serverName = ""
                                    directories = ""
                                Next
                                For Each serverKey In serverDirectories.Keys
                                    Common.SharePointWebServerName = ""
                                    ' Set before this server's files are read because each report
                                    ' row copies Common.SharePointWebServerName.
                                    Common.SharePointWebServerName = serverKey.ToString

                                    directoryList = serverDirectories(serverKey).ToString().Split("|")

                                    ' Sorted so directories are visited in a fixed order.
                                    Array.Sort(directoryList)
                                    processedDirectories = New ArrayList

                                    For index = 0 To directoryList.Length - 1
                                        directoryPath = ""
                                        baseDirectory = directoryList(index)
                                        ' The match is case-insensitive: a path already containing
                                        ' the site folder is used as is, otherwise the folder is
                                        ' appended; with siteId 1, C:\inetpub\logs\LogFiles
                                        ' becomes C:\inetpub\logs\LogFiles\W3SVC1.
                                        If LCase(baseDirectory).Contains(LCase("W3SVC" & siteId)) Then
                                            directoryPath = baseDirectory
                                        Else
                                            directoryPath = Path.Combine(baseDirectory, "W3SVC" & siteId)
                                        End If
                                        ' Lowercased paths, kept per server, stop a directory that
                                        ' differs only in case from being read twice.
                                        If Not processedDirectories.Contains(LCase(directoryPath)) Then

                                            If Directory.Exists(directoryPath) Then

                                                processedDirectories.Add(LCase(directoryPath))
                                                logFiles = Directory.GetFiles(directoryPath)

                                                If logFiles.Length > 0 Then

                                                    ' The progress total and counter are reset for each
                                                    ' directory.
                                                    Me.ProgressTotal = logFiles.Length
                                                    Me._processedSiteCount = 0

                                                    For Each logFile In logFiles

                                                        Try
                                                            If IsCancelled() Then
                                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", "Cancellation happened")
                                                                Exit Sub
                                                            End If

                                                            _processedSiteCount = _processedSiteCount + 1

                                                            logFilePath = logFile
                                                            creationTime = IO.File.GetCreationTime(logFilePath)
                                                            lastWriteTime = IO.File.GetLastWriteTime(logFilePath)
                                                            ' Every file's times are recorded in Common's lists,
                                                            ' whether or not the file falls in the range.
                                                            Common.ListFromDate.Add(creationTime)
                                                            Common.ListToDate.Add(lastWriteTime)
                                                            ' A file qualifies if either its creation or its
                                                            ' last-write time lies in the inclusive range; a
                                                            ' file created before the start but last written
                                                            ' inside the range still qualifies.
                                                            If ((creationTime >= startDate And creationTime <= endDate) Or (lastWriteTime <= endDate And lastWriteTime >= startDate)) Then
                                                                fileSize = CalculateSizeOfLogFile3(logFile)
                                                                ' fileIndex advances only for qualifying files and
                                                                ' is passed with logFileCount for the progress
                                                                ' message.
                                                                fileIndex = fileIndex + 1
                                                                ' siteId is narrowed to Integer for the reader; the
                                                                ' alternate URL and status targets go along with the
                                                                ' file.
                                                                ProcessLogDetails(webApp, logFilePath, logDirectory, CInt(siteId), alternateUrl, _statusUpdater, fileIndex, logFileCount, statusEventSource)

                                                            End If
                                                        Catch ex As Exception

                                                            ' A failure on one file is logged and the loop moves
                                                            ' on to the next file.
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", "Unable to proceed reading log files.")
                                                        End Try
                                                    Next
                                                    logFiles = Nothing
                                                Else
                                                    ' An existing but empty directory sets the flag and
                                                    ' is listed separately from missing ones.
                                                    Me._missingLogPath = True
                                                    _emptyLogDirectories.Add(directoryPath)
                                                End If

                                            Else
                                                ' A missing directory is not added to
                                                ' processedDirectories, so a repeat is logged again
                                                ' but appears in _missingLogDirectories only once.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", "The path specified " & directoryPath & " does not exist.")
                                                Me._missingLogPath = True
                                                If Not _missingLogDirectories.Contains(directoryPath) Then
                                                    _missingLogDirectories.Add(directoryPath)
                                                End If
                                            End If
                                        End If

                                    Next
                                    processedDirectories = Nothing
                                    directoryList = Nothing
                                Next
                                serverDirectories = Nothing
                            End If
                        Catch exc As Exception

                            ' A failure for one zone is logged and the next alternate URL is
                            ' tried.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", "alturl", exc.Message)

                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            ' Anything outside the per-zone handler ends the run and is logged.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", Err.Number & vbTab & Err.Description)
        End Try

    End Sub
#End Region


#End Region


End Class
