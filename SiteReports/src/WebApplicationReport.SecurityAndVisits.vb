' Writes one report row per SharePoint web application for its data retrieval settings, its user
' permission rights mask or its Web Part page security, and reads IIS log files for page visit
' reporting. Each Process method walks the farm's content web applications, checks CheckTaskStatus
' before each one, and then handles the local Central Administration application after the loop.
' Each Write method fills a single row, saves it through _reportAdapter.Update and clears the
' table before returning. Log reading keeps the IIS log reader, the visit dictionary and the
' continue flag in fields that ProcessLogDetails sets up before ProcessLogFiles runs and releases
' afterwards. Every error handler logs the error and resumes at the next statement instead of
' aborting.
Imports System.Data.SqlClient
Imports System.IO

Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI


Partial Public Class WebApplicationReport

    Implements IPermissionReporter

    ''' <summary>
    ''' File name, without its folder, of the log that ProcessLogFile is currently reading.
    ''' </summary>
    Private _currentLogFileName As String
    ''' <summary>
    ''' Set to True by ProcessLogDetails; the folder loop and the record loop both stop as soon as
    ''' it is False.
    ''' </summary>
    Private _continueReading As Boolean
    ''' <summary>
    ''' Age limit in days for a log file to be read when the report-days option is selected.
    ''' </summary>
    Private _reportDays As Integer
    ''' <summary>
    ''' Late-bound MSWC.IISLog COM object, so its members are resolved at run time; it is only valid
    ''' during a ProcessLogDetails call.
    ''' </summary>
    Private _iisLogReader As Object
    ''' <summary>
    ''' Scripting.Dictionary handed to ProcessLine3 for every record; it is created and released by
    ''' ProcessLogDetails.
    ''' </summary>
    Private _visitDictionary As Object
    Private _dateRangeInitialized As Boolean


    ''' <summary>
    ''' Builds a comma-separated provider list, fills one data retrieval row for webApp and saves it
    ''' at once. A Nothing webApp writes nothing.
    ''' </summary>
    Private Sub WriteDataRetrievalSettings(ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication)
        On Error GoTo ErrHndl

        If Not webApp Is Nothing Then

            Dim strCurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

            ' The zone found from _siteUrl is used only to resolve the Central Administration
            ' response URI below.
            strCurrentUrlZone = CommonFunctions.FindUrlZone(_siteUrl)

            Dim strdataproviders As String
            Dim intdataproviders As Integer

            intdataproviders = webApp.DataRetrievalProvider.OleDbProviders.Count

            strdataproviders = ""

            Dim i As Integer

            ' Each provider is followed by ", ", so providers A and B give "A, B, ", which the
            ' trim below turns into "A, B". With no providers the string stays empty and the trim
            ' is skipped.
            For i = 0 To intdataproviders - 1
                strdataproviders = strdataproviders & webApp.DataRetrievalProvider.OleDbProviders.Item(i) & ", "
            Next

            If strdataproviders.EndsWith(", ") = True Then
                strdataproviders = Mid(strdataproviders, 1, Len(strdataproviders) - 2)
            End If


            Dim drow As DataRow
            drow = _reportTable.NewRow()

            Dim nostatusupdate As Boolean = False


            ' Central Administration is named through GetCentralAdminName2 applied to its response
            ' URI in the zone; every other application uses its Name.
            If webApp.IsAdministrationWebApplication Then
                drow("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(strCurrentUrlZone).ToString())
            Else
                drow("Web Application") = webApp.Name
            End If

            drow("Inherit Central Administration Application Settings") = webApp.InheritDataRetrievalSettings
            drow("Data Retrieval Services") = strdataproviders
            drow("Limit Response Size (in KB)") = CDbl(webApp.DataRetrievalProvider.MaximumResponseSize)
            drow("Data Source Time-out (in secs)") = webApp.DataRetrievalProvider.RequestTimeout
            drow("Services Enabled") = webApp.DataRetrievalProvider.Enabled
            drow("Update Support Enabled") = webApp.DataRetrievalProvider.UpdateAllowed

            _reportTable.Rows.Add(drow)

            If drow IsNot Nothing Then
                drow = Nothing
            End If

            ' Update sends just this one new row, and clearing the table afterwards keeps the next
            ' call from resending it.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            ' nostatusupdate is a local that starts False, so each call issues one status update
            ' after its row is saved.
            If Not nostatusupdate Then
                PerformStatusUpdate("Retrieving " & _reportName & " information for '" & webApp.Name & "'", 0)
                nostatusupdate = True
            End If
        End If


        Exit Sub

ErrHndl:
        ' Resume Next carries on after the failing statement, so a property that throws leaves its
        ' column unset while the row is still added and saved.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationDataRetrievalSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)

        Resume Next

    End Sub


    ''' <summary>
    ''' Writes a rights mask row for every content web application and then for Central
    ''' Administration.
    ''' </summary>
    Private Sub ProcessUserPermissions()
        On Error GoTo ErrHndl

        PerformStatusUpdate("Connecting to SharePoint...", 0)
        Dim webApp As Microsoft.SharePoint.Administration.SPWebApplication
        Dim webApps As Microsoft.SharePoint.Administration.SPWebApplicationCollection
        webApps = Microsoft.SharePoint.Administration.SPWebService.ContentService.WebApplications

        If Not webApps Is Nothing Then

            For Each webApp In webApps

                ' Cancellation returns at once, so the remaining applications and Central
                ' Administration are not written.
                If CheckTaskStatus() Then
                    Exit Sub
                End If


                WriteUserPermissions(webApp)

            Next

            webApp = Nothing

            ' Central Administration is written separately once the content applications are done.
            webApp = Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local
            WriteUserPermissions(webApp)

            webApps = Nothing

        End If

        Exit Sub

ErrHndl:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationUserPermissionInformation()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)

        Resume Next
    End Sub

    ''' <summary>
    ''' Fills one row holding webApp's RightsMask as text and saves it straight away, following the
    ''' same row, save and clear order as WriteDataRetrievalSettings.
    ''' </summary>
    Private Sub WriteUserPermissions(ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication)
        On Error GoTo ErrHndl

        If Not webApp Is Nothing Then

            Dim strCurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

            strCurrentUrlZone = CommonFunctions.FindUrlZone(_siteUrl)

            Dim drow As DataRow
            drow = _reportTable.NewRow()

            Dim nostatusupdate As Boolean = False


            If webApp.IsAdministrationWebApplication Then
                drow("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(strCurrentUrlZone).ToString())
            Else
                drow("Web Application") = webApp.Name
            End If

            drow("User Permissions") = webApp.RightsMask.ToString()
            _reportTable.Rows.Add(drow)

            If drow IsNot Nothing Then
                drow = Nothing

            End If

            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If Not nostatusupdate Then
                PerformStatusUpdate("Retrieving " & _reportName & " information for '" & webApp.Name & "'", 0)
                nostatusupdate = True
            End If
        End If

        Exit Sub

ErrHndl:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationUserPermissionInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)

        Resume Next

    End Sub


    ''' <summary>
    ''' Writes Web Part page security rows for every content web application, then for Central
    ''' Administration.
    ''' </summary>
    Private Sub ProcessWebPartPagesSecurity()
        On Error GoTo ErrHndl

        PerformStatusUpdate("Connecting to SharePoint...", 0)
        Dim webApp As Microsoft.SharePoint.Administration.SPWebApplication
        Dim webApps As Microsoft.SharePoint.Administration.SPWebApplicationCollection
        webApps = Microsoft.SharePoint.Administration.SPWebService.ContentService.WebApplications

        If Not webApps Is Nothing Then

            For Each webApp In webApps

                If CheckTaskStatus() Then
                    Exit Sub
                End If


                ' The processed count grows only for content applications, not for the Central
                ' Administration row below.
                _processedSiteCount = _processedSiteCount + 1
                WriteWebPartPagesSecurity(webApp)

            Next

            webApp = Nothing
            webApp = Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local
            WriteWebPartPagesSecurity(webApp)
            webApps = Nothing

        End If


        Exit Sub

ErrHndl:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationWebPartPagesSecurityInformation()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)

        Resume Next

    End Sub


    ''' <summary>
    ''' Saves one row with the three Web Part permission flags of webApp.
    ''' </summary>
    Private Sub WriteWebPartPagesSecurity(ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication)
        On Error GoTo ErrHndl

        If Not webApp Is Nothing Then

            Dim strCurrentUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

            strCurrentUrlZone = CommonFunctions.FindUrlZone(_siteUrl)

            Dim drow As DataRow
            drow = _reportTable.NewRow()

            Dim nostatusupdate As Boolean = False


            If webApp.IsAdministrationWebApplication Then
                drow("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(strCurrentUrlZone).ToString())
            Else
                drow("Web Application") = webApp.Name
            End If

            drow("Allow Web Parts To Communicate") = webApp.AllowPartToPartCommunication
            drow("Allow Access To Web Part Catalog") = webApp.AllowAccessToWebPartCatalog
            drow("Allow Contributors To Edit Scriptable Web Parts") = webApp.AllowContributorsToEditScriptableParts
            _reportTable.Rows.Add(drow)

            If drow IsNot Nothing Then
                drow = Nothing

            End If

            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If Not nostatusupdate Then
                PerformStatusUpdate("Retrieving " & _reportName & " information for '" & webApp.Name & "'", 0)
                nostatusupdate = True
            End If
        End If

        Exit Sub

ErrHndl:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationWebPartPagesSecurityInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)

        Resume Next

    End Sub


    ''' <summary>
    ''' Collects page usage for every web application when _reportScope is 1, or otherwise for the
    ''' single application that contains _siteUrl.
    ''' </summary>
    Public Sub ProcessPageVisits()
        On Error GoTo ErrHndl
        Dim urlZone As Microsoft.SharePoint.Administration.SPUrlZone

        urlZone = CommonFunctions.FindUrlZone(_siteUrl)

        Dim webapp As Microsoft.SharePoint.Administration.SPWebApplication

        Dim q As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource = Nothing
        ' A status event source is passed on only when marquee text is set; otherwise both
        ' trackers are Nothing.
        If _marqueeText <> "" Then q = _statusEventSource

        PerformStatusUpdate("Connecting to SharePoint...", 0)
        Dim webApplications As Microsoft.SharePoint.Administration.SPWebApplicationCollection
        webApplications = Microsoft.SharePoint.Administration.SPWebService.ContentService.WebApplications

        If _reportScope = 1 Then ' All Web Applications

            If Not webApplications Is Nothing Then


                For Each webapp In webApplications
                    If Not webapp Is Nothing Then

                        If CheckTaskStatus() Then
                            Exit Sub
                        End If


                        If _marqueeText = "" Then
                            GetWebApplicationPageUsageInformation2(webapp, Nothing, Nothing)
                        Else
                            ' x is always Nothing here, so q is the only tracker that reaches the
                            ' usage method.
                            Dim x As Pelvera.Office.Application.UI.ProcessStatusUpdater = Nothing
                            GetWebApplicationPageUsageInformation2(webapp, x, q)
                        End If
                    End If
                Next


                webapp = Nothing


                webapp = Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local

                If _marqueeText = "" Then
                    GetWebApplicationPageUsageInformation2(webapp, Nothing, Nothing)
                Else

                    Dim x As Pelvera.Office.Application.UI.ProcessStatusUpdater = Nothing
                    GetWebApplicationPageUsageInformation2(webapp, x, q)
                End If

                webApplications = Nothing
            End If
        Else

            ' Lookup resolves the web application that serves _siteUrl.
            webapp = Microsoft.SharePoint.Administration.SPWebApplication.Lookup(New Uri(_siteUrl))

            If _marqueeText = "" Then
                GetWebApplicationPageUsageInformation2(webapp, Nothing, Nothing)
            Else

                Dim x As Pelvera.Office.Application.UI.ProcessStatusUpdater = Nothing
                GetWebApplicationPageUsageInformation2(webapp, x, q)
            End If


        End If
        webapp = Nothing

        Exit Sub

ErrHndl:
        ' The log names _siteUrl when no application was resolved, otherwise the application's
        ' response URI in the zone.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageVisitsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(webapp Is Nothing, _siteUrl, webapp.GetResponseUri(urlZone).ToString()))
        Resume Next
    End Sub


    ''' <summary>
    ''' Creates the IIS log reader and visit dictionary, resets _continueReading to True, runs
    ''' ProcessLogFiles and then releases both objects. The fields have to be set before the call
    ''' because the per-file code reads them and does not receive them as arguments.
    ''' </summary>
    Private Sub ProcessLogDetails(ByVal webapp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal strLogFileName As String, ByVal objLogRecord As Object, ByVal intInstanceId As Integer, ByVal alternateurl As Microsoft.SharePoint.Administration.SPAlternateUrl, ByVal spuitrackerentry As Pelvera.Office.Application.UI.ProcessStatusUpdater, ByVal totalfilescount As Integer, ByVal fileiterationpos As Integer, Optional ByVal _sspUpdater As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource = Nothing)

        On Error GoTo err_GetLogDetails

        Dim objIISLogFile As Object

        objIISLogFile = CreateObject("MSWC.IISLog")
        _iisLogReader = objIISLogFile
        _visitDictionary = CreateObject("Scripting.Dictionary")
        _continueReading = True
        Call ProcessLogFiles(webapp, strLogFileName, objLogRecord, intInstanceId, alternateurl, spuitrackerentry, totalfilescount, fileiterationpos, _sspUpdater)

        ' Releasing the fields means no reader or dictionary carries over to a later call.
        _iisLogReader = Nothing
        _visitDictionary = Nothing

        Exit Sub

err_GetLogDetails:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetLogDetails()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' A path to an existing file is read as one log; any other path is treated as a folder whose
    ''' .log files are read one after another.
    ''' </summary>
    Private Sub ProcessLogFiles(ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal strLogFileName As String, ByVal objLogRecord As Object, ByVal intInstanceId As Integer, ByVal alternateurl As Microsoft.SharePoint.Administration.SPAlternateUrl, ByVal spuitrackerentry As Pelvera.Office.Application.UI.ProcessStatusUpdater, ByVal totalfilescount As Integer, ByVal fileiterationpos As Integer, Optional ByVal _sspUpdater As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource = Nothing)
        On Error GoTo err_GetLogFiles

        If System.IO.File.Exists(strLogFileName) Then
            'process the single log file
            If Common.GReportName = "Site Usage Summary" Or Common.GReportName = "Site Visitors" Or Common.GReportName = "Page Hits" Or Common.GReportName = "List Hits" Or Common.GReportName = "Site Hits Summary" Then
                ' Usage-style report names go to GetUsageFromIIS, monthly variants go to
                ' GetMonthlyUsageFromIIS, and any other report name falls through to ProcessFile3.
                CommonFunctions.GetUsageFromIIS(webApp, strLogFileName, intInstanceId, alternateurl, spuitrackerentry, totalfilescount, fileiterationpos, _sspUpdater)
            ElseIf (Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage") Then
                CommonFunctions.GetMonthlyUsageFromIIS(webApp, strLogFileName, intInstanceId, alternateurl, spuitrackerentry, totalfilescount, fileiterationpos, _sspUpdater)

            Else
                ProcessFile3(webApp, strLogFileName, objLogRecord, intInstanceId, totalfilescount, fileiterationpos, _sspUpdater)
            End If

        Else
            'process all files in the folder
            Dim fileList() As String
            ' Only files matching *.Log in the folder itself are read; subfolders are not
            ' searched.
            fileList = Directory.GetFiles(strLogFileName, "*.Log")
            Dim fileName As String
            For Each fileName In fileList
                ProcessFile3(webApp, fileName, objLogRecord, intInstanceId, totalfilescount, fileiterationpos, _sspUpdater)
                'Check whether reading should continue
                If _continueReading = False Then
                    ' Stops before the next file once reading has been turned off.
                    Exit Sub
                End If
            Next
        End If

        Exit Sub

err_GetLogFiles:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetLogFiles()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Reads one log file record by record through ProcessLine3, but only when the file's last
    ''' write date falls inside the selected report window.
    ''' </summary>
    Private Sub ProcessLogFile(ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal strLogFileName As String, ByVal objLogRecord As Object, ByVal intInstanceId As Integer)

        On Error GoTo err_ProcessFile
        Dim bProcessFile As Boolean = False
        Dim Opening As Boolean = False
        If Common.ReportDaysOptionSelected Then

            ' While _dateRangeInitialized is False, a changed report-days setting is copied into
            ' _reportDays; otherwise the earlier value is kept.
            If _dateRangeInitialized = False Then
                If Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
            End If
            Dim dtmtodaysdate As DateTime = DateTime.UtcNow
            Dim dttoday As DateTime = dtmtodaysdate.Date
            Dim dtmlastwriteaccessdate As DateTime = System.IO.Directory.GetLastWriteTimeUtc(strLogFileName)

            ' Both sides are whole dates, so a file last written at 23:59 on the 7th gives 3 days
            ' when today is the 10th. With _reportDays at 3 it is read, and at 2 it is skipped. A
            ' future date gives a negative count and is read.
            Dim result As TimeSpan = dttoday.Subtract(dtmlastwriteaccessdate.Date)
            If result.Days <= _reportDays Then
                bProcessFile = True
            End If
        Else

            ' Explicit range mode reads the file when its last write date lies between
            ' ReportStartDate and ReportEndDate, both ends included.
            If (System.IO.Directory.GetLastWriteTimeUtc(strLogFileName).Date >= Common.ReportStartDate) And (System.IO.Directory.GetLastWriteTimeUtc(strLogFileName).Date <= Common.ReportEndDate) Then
                bProcessFile = True
            End If
        End If

        If bProcessFile Then
            ' Takes the text after the last backslash, so C:\logs\ex1.log gives ex1.log; a path
            ' without a backslash is kept whole because InStrRev returns 0.
            _currentLogFileName = Mid(strLogFileName, InStrRev(strLogFileName, "\") + 1)

            ' Opening marks the OpenLogFile call so the error handler can tell that the failure
            ' came from opening the file.
            Opening = True
            _iisLogReader.OpenLogFile(strLogFileName, IISLog.IOMode.ForReading, "W3SVC", intInstanceId, "W3C Extended Log File Format")
            Opening = False

            ' One record is read before the loop and another at the end of each pass, so
            ' AtEndOfLog is tested right after every read.
            _iisLogReader.ReadLogRecord()
            Do While bProcessFile AndAlso Not _iisLogReader.AtEndOfLog And _continueReading

                ' The log file is closed before returning on cancellation.
                If CheckTaskStatus() Then
                    _iisLogReader.CloseLogFiles(IISLog.IOMode.ForReading)
                    Exit Sub
                End If


                ProcessLine3(webApp, _iisLogReader, _visitDictionary)
                _iisLogReader.ReadLogRecord()
            Loop
            ' Closes the file after the last record, or when _continueReading turns False.
            _iisLogReader.CloseLogFiles(IISLog.IOMode.ForReading)
        End If
        Exit Sub

err_ProcessFile:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "ProcessFile()", Err.Number & vbTab & Err.Description)
        ' A file that cannot be opened is skipped rather than read.
        If Opening Then bProcessFile = False
        ' After a failed open, bProcessFile is False, so the loop condition fails and no records
        ' are processed.
        Resume Next


    End Sub
End Class
