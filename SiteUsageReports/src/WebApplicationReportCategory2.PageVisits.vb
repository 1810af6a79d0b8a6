' Collects SharePoint web application settings and IIS page-visit records into a report table,
' writing each row to the database through a data adapter as soon as it is built. GetPageVisits
' picks either every content web application plus the local Central Administration application, or
' the single application found at the target URL, and hands each one to GetPageUsageInformation.
' ProcessLogDetails creates the shared LogReader and LookupDictionary fields. ProcessLogFiles then
' chooses, by the current report name, between the common IIS usage helpers and this class's own
' reader, which filters each log by date and passes its records one at a time to ProcessLogLine.
' Every method except GetLogFileSize logs an error and resumes at the next statement instead of
' failing. ShouldCancel and ContinueProcessing are checked between items so that a run can stop
' early.
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports System.Web
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.PELMEDOR

''' <summary>
''' WebApplicationReportCategory2 class used to handle web application reports.
''' </summary>
''' <remarks></remarks>
Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

#Region "OptionalReport"

    ''' <summary>
    ''' this function will write web application security information info in database.
    ''' </summary>
    ''' <param name="CurrentWebApplication"></param>
    ''' <remarks></remarks>
    Private Sub SaveUserPermissions(ByVal CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication)
        ' Builds one row holding the application's display name and its RightsMask as text, writes
        ' it through _reportAdapter and then empties _reportTable, so the table holds no rows
        ' between calls. Errors are logged and execution resumes at the following statement, so a
        ' failed column assignment does not stop the row from being saved.
        On Error GoTo ErrorHandler
        If Not CurrentWebApplication Is Nothing Then
            Dim blnStatusMessageAdded As Boolean
            blnStatusMessageAdded = False
            Dim dr As DataRow
            dr = _reportTable.NewRow

            ' Central Administration is named from its response URL in the zone that _targetUrl
            ' belongs to, rather than from its Name property.
            If CurrentWebApplication.IsAdministrationWebApplication Then
                Dim CurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone
                CurrentUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
                dr("Web Application") = CommonFunctions2.GetCentralAdminName2(CurrentWebApplication.GetResponseUri(CurrentUrlZone).ToString)
            Else
                dr("Web Application") = CurrentWebApplication.Name
            End If

            dr("User Permissions") = CurrentWebApplication.RightsMask.ToString

            _reportTable.Rows.Add(dr)
            If Not dr Is Nothing Then
                dr = Nothing
            End If
            Me._reportAdapter.Update(_reportTable)
            ' Clearing after Update keeps _reportTable from growing, since each call adds exactly
            ' one row.
            _reportTable.Rows.Clear()
            ' blnStatusMessageAdded is local and starts False, so the progress message is reported
            ' once on every call.
            If Not blnStatusMessageAdded Then
                Me.ReportProgress("Retrieving " & Me.ReportName & " information for '" & CurrentWebApplication.Name & "'", 0)
                blnStatusMessageAdded = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationUserPermissionInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & CurrentWebApplication.Name)
        Resume Next
    End Sub

    ''' <summary>
    ''' this function will write web application web part pages security information info in database.
    ''' </summary>
    ''' <param name="CurrentWebApplication"></param>
    ''' <remarks></remarks>
    Private Sub SaveWebPartPagesSecurity(ByVal CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication)
        ' Follows the same save pattern as SaveUserPermissions, recording the application's three
        ' web part flags as its columns.
        On Error GoTo ErrorHandler
        If Not CurrentWebApplication Is Nothing Then
            Dim blnStatusMessageAdded As Boolean
            blnStatusMessageAdded = False
            Dim dr As DataRow
            dr = _reportTable.NewRow

            If CurrentWebApplication.IsAdministrationWebApplication Then
                Dim CurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone
                CurrentUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
                dr("Web Application") = CommonFunctions2.GetCentralAdminName2(CurrentWebApplication.GetResponseUri(CurrentUrlZone).ToString)
            Else
                dr("Web Application") = CurrentWebApplication.Name
            End If

            dr("Allow Web Parts To Communicate") = CurrentWebApplication.AllowPartToPartCommunication
            dr("Allow Access To Web Part Catalog") = CurrentWebApplication.AllowAccessToWebPartCatalog
            dr("Allow Contributors To Edit Scriptable Web Parts") = CurrentWebApplication.AllowContributorsToEditScriptableParts

            _reportTable.Rows.Add(dr)
            If Not dr Is Nothing Then
                dr = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If Not blnStatusMessageAdded Then
                Me.ReportProgress("Retrieving " & Me.ReportName & " information for '" & CurrentWebApplication.Name & "'", 0)
                blnStatusMessageAdded = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationWebPartPagesSecurityInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & CurrentWebApplication.Name)
        Resume Next
    End Sub


    ''' <summary>
    ''' This function writes the web part pages security information of every web application into database.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessWebApplications()
        ' Saves the web part page settings of each content web application, then of the local
        ' Central Administration application, which is fetched and saved by a separate call after
        ' the loop.
        On Error GoTo ErrorHandler
        Me.ReportProgress("Connecting to SharePoint...", 0)
        Dim CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication
        Dim CurrentWebApplicationCollection As Microsoft.SharePoint.Administration.SPWebApplicationCollection
        CurrentWebApplicationCollection = SPWebService.ContentService.WebApplications
        ' The progress counters are reset here so that totals from a previous run do not carry
        ' over.
        Me._totalCount = CurrentWebApplicationCollection.Count
        Me._processedCount = 0
        If Not CurrentWebApplicationCollection Is Nothing Then

            For Each CurrentWebApplication In CurrentWebApplicationCollection
                ' Cancelling leaves the method at once, so the Central Administration application
                ' is not saved either.
                If ShouldCancel() Then Exit Sub
                Me._processedCount = Me._processedCount + 1
                ' Keeps _totalCount at 1 or more, so a percentage computed as _processedCount /
                ' _totalCount cannot divide by zero.
                If Me._totalCount = 0 Then Me._totalCount = 1
                SaveWebPartPagesSecurity(CurrentWebApplication)
                If Not String.IsNullOrEmpty(Me._marqueeText) Then
                    'add marquee in task grid
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
            Next
            CurrentWebApplication = Nothing

            CurrentWebApplication = SPAdministrationWebApplication.Local
            SaveWebPartPagesSecurity(CurrentWebApplication)
            CurrentWebApplication = Nothing

            CurrentWebApplicationCollection = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' The log detail falls back to _targetUrl when no application is current, for instance
        ' before the loop has started.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationWebPartPagesSecurityInformation()", Err.Number & vbTab & Err.Description & vbTab & If(CurrentWebApplication Is Nothing, _targetUrl, CurrentWebApplication.Name))
        Resume Next
    End Sub

    ''' <summary>
    ''' this funftion will get page visits information from the log information.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetPageVisits()
        On Error GoTo ErrorHandler

        Dim IntProcessedFilesPercentage As Integer
        Dim ProgressStatus As TaskRunnerStatusUpdateEventSource
        Dim CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication
        Dim CurrentWebApplicationCollection As Microsoft.SharePoint.Administration.SPWebApplicationCollection
        Dim CurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone
        Dim ProcessStatus As ProcessStatusUpdater
        CurrentUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
        ProgressStatus = Nothing
        ' ProgressStatus carries _statusUpdateSource only in marquee mode; otherwise it stays
        ' Nothing, and every GetPageUsageInformation call below receives Nothing for both status
        ' arguments.
        If Me._marqueeText <> "" Then
            ProgressStatus = Me._statusUpdateSource
        End If
        ReportProgress("Connecting to SharePoint...", 0)
        CurrentWebApplicationCollection = SPWebService.ContentService.WebApplications

        ' A _scopeMode of 1 covers every content web application plus Central Administration; any
        ' other value reports only the application that SPWebApplication.Lookup finds for
        ' _targetUrl.
        If Me._scopeMode = 1 Then
            'The Selected option is All Web Applications

            Me._totalCount = CurrentWebApplicationCollection.Count
            Me._processedCount = 0

            If Not CurrentWebApplicationCollection Is Nothing Then
                For Each CurrentWebApplication In CurrentWebApplicationCollection
                    ' Null entries are skipped without being counted, so _processedCount can end
                    ' below _totalCount.
                    If CurrentWebApplication IsNot Nothing Then
                        If ShouldCancel() Then Exit Sub
                        Me._processedCount = Me._processedCount + 1
                        If Me._totalCount = 0 Then Me._totalCount = 1

                        If Not String.IsNullOrEmpty(Me._marqueeText) Then
                            'add marquee in task grid
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If

                        ' Example: with 3 applications, the second one gives 2 / 3 * 100 = 66.67,
                        ' which CInt rounds to 67.
                        IntProcessedFilesPercentage = CInt(Me._processedCount / Me._totalCount * 100)

                        If String.IsNullOrEmpty(Me._marqueeText) Then
                            GetPageUsageInformation(CurrentWebApplication, Nothing, Nothing)
                        Else
                            ' ProcessStatus is reset to Nothing before each call, so
                            ' GetPageUsageInformation always receives Nothing as its second
                            ' argument.
                            ProcessStatus = Nothing
                            GetPageUsageInformation(CurrentWebApplication, ProcessStatus, ProgressStatus)
                        End If
                    End If
                Next
                CurrentWebApplication = Nothing

                ' Central Administration is handled once more after the loop, with the same choice
                ' of status arguments.
                CurrentWebApplication = SPAdministrationWebApplication.Local

                If String.IsNullOrEmpty(Me._marqueeText) Then
                    GetPageUsageInformation(CurrentWebApplication, Nothing, Nothing)
                Else
                    ProcessStatus = Nothing
                    GetPageUsageInformation(CurrentWebApplication, ProcessStatus, ProgressStatus)
                End If

                CurrentWebApplicationCollection = Nothing
            End If
        Else
            CurrentWebApplication = Microsoft.SharePoint.Administration.SPWebApplication.Lookup(New Uri(Me._targetUrl))

            If String.IsNullOrEmpty(Me._marqueeText) Then
                GetPageUsageInformation(CurrentWebApplication, Nothing, Nothing)
            Else
                ProcessStatus = Nothing
                GetPageUsageInformation(CurrentWebApplication, ProcessStatus, ProgressStatus)
            End If
        End If
        CurrentWebApplication = Nothing
        System.GC.Collect()
        Exit Sub
ErrorHandler:
        ' When an application is current, its response URL in the _targetUrl zone is logged
        ' instead of its name.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageVisitsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(CurrentWebApplication Is Nothing, _targetUrl, CurrentWebApplication.GetResponseUri(CurrentUrlZone).ToString))
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets up the shared state for one log source: a new IIS log reader in LogReader and a
    ''' late-bound Scripting.Dictionary in LookupDictionary, which ProcessLogFile and ProcessLogLine
    ''' reach through these fields. ContinueProcessing is reset to True so that a stop from an
    ''' earlier source does not carry over. Both fields are set to Nothing afterwards, so
    ''' ProcessLogFiles has to run between these assignments.
    ''' </summary>
    Private Sub ProcessLogDetails(ByVal CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal PathName As String, ByVal Data As Object, ByVal Port As Integer, ByVal CurrentAlternateUrl As SPAlternateUrl, ByVal marqueeProcessStatus As ProcessStatusUpdater, ByVal DaysCount As Integer, ByVal count As Integer, Optional ByVal ProcessStatus As TaskRunnerStatusUpdateEventSource = Nothing)
        On Error GoTo ErrorHandler

        LogReader = New IISLog.LogScriptingClass()
        LookupDictionary = CreateObject("Scripting.Dictionary")
        Me.ContinueProcessing = True

        ProcessLogFiles(CurrentWebApplication, PathName, Data, Port, CurrentAlternateUrl, marqueeProcessStatus, DaysCount, count, ProcessStatus)

        LogReader = Nothing
        LookupDictionary = Nothing

        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetLogDetails()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    Private Sub ProcessLogFiles(ByVal CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal PathName As String, ByVal Data As Object, ByVal Port As Integer, ByVal CurrentAlternateUrl As SPAlternateUrl, ByVal marqueeProcessStatus As ProcessStatusUpdater, ByVal DaysCount As Integer, ByVal count As Integer, Optional ByVal ProcessStatus As TaskRunnerStatusUpdateEventSource = Nothing)
        On Error GoTo ErrorHandler
        Dim logFile As String
        ' PathName may name either a single log file or a folder. A single file is routed by
        ' Common.GReportName: the five non-monthly usage report names go to
        ' CommonFunctions.GetUsageFromIIS, the four Monthly Usage names go to
        ' GetMonthlyUsageFromIIS, and any other name goes to ProcessLogFile in this class.
        If System.IO.File.Exists(PathName) Then
            If Common.GReportName = "Site Usage Summary" Or Common.GReportName = "Site Visitors" Or Common.GReportName = "Page Hits" Or Common.GReportName = "List Hits" Or Common.GReportName = "Site Hits Summary" Then
                'to check the report type while reading the Info from Log
                CommonFunctions.GetUsageFromIIS(CurrentWebApplication, PathName, Port, CurrentAlternateUrl, marqueeProcessStatus, DaysCount, count, ProcessStatus)
            ElseIf Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage" Then
                CommonFunctions.GetMonthlyUsageFromIIS(CurrentWebApplication, PathName, Port, CurrentAlternateUrl, marqueeProcessStatus, DaysCount, count, ProcessStatus)
            Else
                ' By position, DaysCount lands in ProcessLogFile's ByRef StageCount and count
                ' lands in its DaysCount; the folder loop below passes them the same way.
                ProcessLogFile(CurrentWebApplication, PathName, Data, Port, DaysCount, count, ProcessStatus)
            End If
        Else

            Dim filearray() As String
            ' A folder is scanned for files matching *.Log, and each one is read with
            ' ProcessLogFile whatever the report name; the scan stops as soon as
            ' ContinueProcessing becomes False.
            filearray = System.IO.Directory.GetFiles(PathName, "*.Log")
            For Each logFile In filearray
                ProcessLogFile(CurrentWebApplication, logFile, Data, Port, DaysCount, count, ProcessStatus)
                If ContinueProcessing = False Then
                    Exit Sub
                End If
            Next

        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetLogFiles()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Reads one log file only if its last write time falls inside the report period, passing each
    ''' record to ProcessLogLine.
    ''' </summary>
    Private Sub ProcessLogFile(ByVal CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal Path As String, ByVal Data As Object, ByVal CurrentPort As Integer, Optional ByRef StageCount As Integer = 0, Optional ByVal DaysCount As Integer = 0, Optional ByVal ProcessStatus As TaskRunnerStatusUpdateEventSource = Nothing)

        On Error GoTo ErrorHandler
        Dim IsValid As Boolean = False
        Dim openingLogFile As Boolean = False
        ' In Report Days mode, an interactive run takes Common.ReportDays only when the criteria
        ' flag says it changed, while a scheduled task keeps its own ReportDays.
        If Common.ReportDaysOptionSelected = True Then
            'Check If Report Days is selected on Report Criteria

            If (Not Me._isScheduledTask) Then
                If (Common.IsReportDaysDateRangeChanged) Then
                    Me.ReportDays = Common.ReportDays
                End If
            End If

            Dim CurrDate As DateTime = DateTime.UtcNow
            Dim CurrentDate As DateTime = CurrDate.Date
            Dim LogsCreatedDate As DateTime = System.IO.Directory.GetLastWriteTimeUtc(Path)
            ' Compares calendar dates in UTC. Example: with ReportDays 7 and today being the 10th,
            ' a file last written on the 3rd gives 7 days and is read, while one written on the
            ' 2nd gives 8 and is skipped.
            Dim ReportdaysDateSpan As TimeSpan = CurrentDate.Subtract(LogsCreatedDate.Date)
            If ReportdaysDateSpan.Days <= Me.ReportDays Then
                IsValid = True
            End If
        Else
            Dim CreatedDate As DateTime = System.IO.Directory.GetLastWriteTimeUtc(Path)
            ' Otherwise the file's UTC last-write date must fall between ReportStartDate and
            ' ReportEndDate, with both ends included.
            If (CreatedDate.Date >= Common.ReportStartDate) And (CreatedDate.Date <= Common.ReportEndDate) Then
                IsValid = True
            End If
        End If

        'Then only this if condition is true.In date range between start & End date file have been processed
        If (IsValid) Then
            ' Takes the text after the last backslash; with no backslash, InStrRev returns 0 and
            ' Mid starts at 1, which keeps the whole path.
            Me.LogFileName = Microsoft.VisualBasic.Mid(Path, InStrRev(Path, "\") + 1)
            With LogReader
                ' openingLogFile is True only around OpenLogFile, so the handler can tell a failed
                ' open from a failed read and turn IsValid off. The loop condition then skips the
                ' file, while CloseLogFiles still runs.
                openingLogFile = True
                .OpenLogFile(Path, IISLog.IOMode.ForReading, "W3SVC", CurrentPort, "W3C Extended Log File Format")
                openingLogFile = False
                ' This first ReadLogRecord primes the reader. Inside the loop, the current record
                ' is processed before the next one is read, and AtEndOfLog ends the loop.
                .ReadLogRecord()
                Dim IntStage As Integer = 0
                Do While IsValid AndAlso Not .AtEndOfLog And ContinueProcessing = True
                    ' The file is closed before a cancel returns, so the reader does not keep it
                    ' open.
                    If ShouldCancel() Then
                        .CloseLogFiles(IISLog.IOMode.ForReading)
                        Exit Sub
                    End If
                    ' IntStage numbers the records from 1 within this file. By position it becomes
                    ' ProcessLogLine's IntLogEntryNumber, while StageCount fills that method's
                    ' ByRef IntStage and DaysCount fills its StageCount.
                    IntStage = IntStage + 1
                    ProcessLogLine(CurrentWebApplication, LogReader, LookupDictionary, StageCount, DaysCount, Path, ProcessStatus, IntStage)
                    .ReadLogRecord()

                Loop
                .CloseLogFiles(IISLog.IOMode.ForReading)
            End With
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "ProcessFile()", Err.Number & vbTab & Err.Description)
        ' A file that cannot be opened is skipped rather than read.
        If openingLogFile Then IsValid = False
        Resume Next

    End Sub

    ''' <summary>
    ''' Turns one log record into a report row when the request is for an .aspx page and has a user
    ''' name, and writes that row at once. The field values are read from the shared LogReader
    ''' field.
    ''' </summary>
    Private Sub ProcessLogLine(ByVal CurrentWebApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal LogObject As Object, ByVal Data As Object, Optional ByRef IntStage As Integer = 0, Optional ByVal StageCount As Integer = 0, Optional ByVal strFile As String = "", Optional ByVal ProcessStatus As TaskRunnerStatusUpdateEventSource = Nothing, Optional ByVal IntLogEntryNumber As Integer = 0)
        On Error GoTo ErrorHandler
        Dim Path() As String
        Dim strfilename As String = ""
        ' strfilename is the part of the path after the last backslash, shown in the progress
        ' message.
        Path = strFile.Split("\")
        strfilename = CStr(Path.GetValue(Path.Length - 1))
        If ShouldCancel() Then Exit Sub
        Dim CurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone
        CurrentUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
        ' The .aspx test is case-sensitive, so a stem ending in .ASPX produces no row.
        If CommonFunctions2.ConvertDbNullValue(LogReader.URIStem, True).ToString.EndsWith(".aspx") And Not IsNothing(LogReader.UserName) Then

            Dim dr As DataRow
            dr = _reportTable.NewRow
            If CurrentWebApplication.IsAdministrationWebApplication Then
                dr("Web Application") = CommonFunctions2.GetCentralAdminName2(CurrentWebApplication.GetResponseUri(CurrentUrlZone).ToString)
            Else
                dr("Web Application") = CurrentWebApplication.Name
            End If
            dr("Front-end Web Server") = Common.SharePointWebServerName
            ' Site URL is the application's response URL in the _targetUrl zone, not an address
            ' taken from the log record.
            dr("Site URL") = CurrentWebApplication.GetResponseUri(CurrentUrlZone).ToString
            dr("Page URL") = HttpUtility.UrlDecode(CommonFunctions2.ConvertDbNullValue(LogReader.URIStem, True))
            dr("User") = CommonFunctions2.ConvertDbNullValue(LogReader.UserName, False)
            dr("Client IP Address") = CommonFunctions2.ConvertDbNullValue(LogReader.ClientIP.ToString, False)
            dr("Visited Date") = CommonFunctions2.ConvertDbNullValue(LogReader.DateTime.ToLocalTime, False)

            _reportTable.Rows.Add(dr)
            If Not dr Is Nothing Then
                dr = Nothing
            End If

            ' Each qualifying record is sent to the database on its own and the table is then
            ' emptied, so memory use does not grow with the size of the log.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            Dim wholeNumberFormat As IFormatProvider
            ' A new culture instance gives a writable copy of the current culture's number format.
            ' With NumberDecimalDigits set to 0, the n format shows group separators and no
            ' fraction, for example 12345 as 12,345 under an English culture.
            wholeNumberFormat = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, False).NumberFormat()
            CType(wholeNumberFormat, System.Globalization.NumberFormatInfo).NumberDecimalDigits = 0

            ' Without marquee text, progress goes through ReportProgress; otherwise it goes
            ' through the ProcessStatus event source passed in.
            If String.IsNullOrEmpty(Me._marqueeText) Then
                ReportProgress("Retrieving " & Me.ReportName & " information for '" & CurrentWebApplication.Name & "'" + vbCrLf + IntLogEntryNumber.ToString("n", wholeNumberFormat) & " log entries processed in " & strfilename & " (" & IntStage.ToString("n", wholeNumberFormat) & " of " & StageCount.ToString("n", wholeNumberFormat) & ") so far.", 0)
            Else
                ProcessStatus.OnTaskRunnerStatusUpdate("Retrieving " & Me.ReportName & " information for '" & CurrentWebApplication.Name & "'" + vbCrLf + IntLogEntryNumber.ToString("n", wholeNumberFormat) & " log entries processed in " & strfilename & " (" & IntStage.ToString("n", wholeNumberFormat) & " of " & StageCount.ToString("n", wholeNumberFormat) & ") so far.", 0)
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "ProcessLine()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns a label such as " of Size 3.5 MB", or an empty string when the file's size cannot be
    ''' read.
    ''' </summary>
    Private Function GetLogFileSize(ByVal filePath As String) As String
        Try
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(filePath)
            Dim decInitialSize As Double = fi.Length
            ' Divides by 1048576, the number of bytes in a megabyte, and rounds to two decimals
            ' through a string. Example: 3,670,016 bytes give 3.5 and the label " of Size 3.5 MB",
            ' since Double.ToString drops the trailing zero.
            decInitialSize = Format(decInitialSize / 1048576, "#.00")
            ' Any size under one megabyte, including an empty file, is reported as 1 MB.
            If decInitialSize < 1 Then decInitialSize = 1
            Return " of Size " & decInitialSize.ToString() & " MB"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "CalculateSizeOfLogFile()", ex.Message)
        End Try
        Return String.Empty
    End Function

#End Region


End Class
