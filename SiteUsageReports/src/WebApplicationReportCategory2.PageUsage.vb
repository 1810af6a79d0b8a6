' Reads IIS log files of a SharePoint web application to gather page usage, counts those log
' files, finds the active IIS log module format, and lists web application features.
' GetPageUsageInformation first calls GetLogFileCount to get a total. It then walks each distinct
' URL zone, groups the IIS log directories by front-end server, and passes each log file dated
' inside the report window to ProcessLogDetails along with a running index and that total. Shared
' fields carry progress (_totalCount, _processedCount) and folder problems (_hasMissingPaths,
' _emptyLogFolders, _missingLogFolders), and Common.SharePointWebServerName holds the server being
' read. CollectWebApplicationsInformation runs CollectWebApplicationFeatures for every content web
' application and then Central Administration, and that method names each one and hands its
' features to WriteFeaturesIntoTable.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.IO
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI

Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter


#Region "Global variables"

#End Region

#Region "WebApplicationReportCategory Methods"

    ''' <summary>
    ''' Collects the page usage and visits information of the web application from its IIS log files
    ''' </summary>
    ''' <param name="wa">web application</param>
    Public Sub GetPageUsageInformation(ByVal wa As SPWebApplication, Optional ByVal updater As ProcessStatusUpdater = Nothing, Optional ByVal taskRunnerEventSource As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource = Nothing)
        Try
            Dim EndDateInString As String = ""

            Dim iisLogDataValue As Object = Nothing

            ' A report URL that is already set is kept, and _targetUrl only fills it when it is
            ' empty.
            If Common.GReportURL = "" Then
                Common.GReportURL = _targetUrl
            End If

            Dim startDate As DateTime = Nothing
            Dim endDate As DateTime = Nothing

            ' Both dates are filled by reference and form the inclusive window that every log
            ' file's dates are tested against below.
            CommonFunctions.FindStartAndEndDate(startDate, endDate)

            ' A passed updater replaces StatusUpdater, and otherwise the current one is kept and
            ' later handed to ProcessLogDetails.
            If updater IsNot Nothing Then
                StatusUpdater = updater
            End If


            ' The task runner event source is stored only when marquee text is set, so without
            ' marquee text _statusUpdateSource keeps its earlier value.
            If _marqueeText <> "" Then
                _statusUpdateSource = taskRunnerEventSource
            End If


            If wa IsNot Nothing Then

                Dim listAltUrlWeburl As New List(Of SPUrlZone)
                ' The count is taken before any file is processed so that ProcessLogDetails
                ' receives a total to set against the running index wfiLogFileCount.
                Dim nTotalItemCount As Integer = GetLogFileCount(wa)

                Dim wfiLogFileCount As Integer = 0
                ' Several alternate URLs can share one zone, and the list lets only the first of
                ' them through, so each zone's log folders are read once.
                For Each alturl As SPAlternateUrl In wa.AlternateUrls
                    If listAltUrlWeburl.Contains(alturl.UrlZone) = False Then
                        listAltUrlWeburl.Add(alturl.UrlZone)

                        Try

                            Dim url = wa.GetResponseUri(alturl.UrlZone).ToString()
                            Dim logfilePath As New DataTable("IISLogFilePathTable")
                            Dim iis_version As Long
                            ' The table is filled with rows carrying "Front-end Web Server" and
                            ' "IIS log directory" columns, and iis_version is filled by reference
                            ' and used to build the W3SVC folder name.
                            CommonFunctions2.GetIisLogFilesPathFromXmlFile(url, logfilePath, iis_version)

                            If logfilePath.Rows.Count > 0 Then
                                Dim iisLogPathString As New Hashtable()
                                Dim wfeServer As String = ""
                                Dim iisLogDirectory As String = ""

                                ' Directories are grouped by server into a Hashtable whose value
                                ' is pipe-joined, e.g. rows (WFE1, D:\Logs) and (WFE1, E:\Logs)
                                ' give WFE1 → "D:\Logs|E:\Logs". The entry is removed and re-added
                                ' because Hashtable.Add throws on an existing key.
                                For Each row As DataRow In logfilePath.Rows
                                    wfeServer = row("Front-end Web Server")
                                    iisLogDirectory = row("IIS log directory")
                                    If iisLogPathString.ContainsKey(wfeServer) Then
                                        iisLogDirectory = iisLogPathString(wfeServer).ToString() + "|" + iisLogDirectory
                                        iisLogPathString.Remove(wfeServer)
                                        iisLogPathString.Add(row("Front-end Web Server"), iisLogDirectory)
                                    Else
                                        iisLogPathString.Add(row("Front-end Web Server"), iisLogDirectory)
                                    End If
                                    wfeServer = ""
                                    iisLogDirectory = ""
                                Next row


                                Dim strWFE As Object
                                For Each strWFE In iisLogPathString.Keys
                                    Pelvera.PELMEDOR.Common.SharePointWebServerName = ""
                                    ' The shared server name holds the current front-end server
                                    ' while all of its folders and files are processed.
                                    Pelvera.PELMEDOR.Common.SharePointWebServerName = strWFE.ToString()
                                    Dim strPath As String = iisLogPathString(strWFE).ToString()
                                    Dim arrPath() As String
                                    ' The pipe-joined string is split back into directories, which
                                    ' are sorted so each server's folders are read in alphabetical
                                    ' order.
                                    arrPath = strPath.Split("|"c)
                                    Array.Sort(arrPath)
                                    Dim wfeEntry As New ArrayList()
                                    Dim iisLogPath As String
                                    Dim i As Integer

                                    For i = 0 To arrPath.Length - 1
                                        iisLogPath = ""
                                        Dim strPartialLogPath As String = arrPath(i)
                                        ' The check is a case-insensitive substring test. With
                                        ' iis_version 5, "D:\Logs" becomes "D:\Logs\W3SVC5", while
                                        ' "d:\logs\w3svc5" is used as is.
                                        If LCase(strPartialLogPath).Contains(LCase("W3SVC" & iis_version)) Then
                                            iisLogPath = strPartialLogPath
                                        Else
                                            iisLogPath = Path.Combine(strPartialLogPath, "W3SVC" & iis_version)
                                        End If

                                        ' wfeEntry holds lowercased folders already read for this
                                        ' server, so directories differing only in case are read
                                        ' once. It is rebuilt for each server, so two servers
                                        ' sharing a folder both read it.
                                        If Not wfeEntry.Contains(LCase(iisLogPath)) Then
                                            If Directory.Exists(iisLogPath) Then
                                                wfeEntry.Add(LCase(iisLogPath))
                                                Dim files() As String = System.IO.Directory.GetFiles(iisLogPath)
                                                If files.Length > 0 Then
                                                    ' The progress counters are reset for each folder,
                                                    ' so they track the current folder and not the whole
                                                    ' run.
                                                    _totalCount = files.Length
                                                    _processedCount = 0
                                                    Dim f As String
                                                    For Each f In files

                                                        ' Either cancellation source ends the whole method
                                                        ' at once and skips the remaining files, folders,
                                                        ' servers and zones. UniversalUpdater also gets
                                                        ' CancelProcess called first.
                                                        If ShouldCancel() Then
                                                            Return
                                                        End If

                                                        If UniversalUpdater.IsCancelRequested Then
                                                            UniversalUpdater.CancelProcess()
                                                            Return
                                                        End If

                                                        _processedCount = _processedCount + 1

                                                        Dim logFileName As String = f
                                                        Dim fCreatedDate As DateTime = File.GetCreationTime(logFileName)
                                                        ' The second date is the last write time and not the
                                                        ' last access time.
                                                        Dim fLastAccessedDate As DateTime = File.GetLastWriteTime(logFileName)

                                                        'added to get the Latest Visits for the filter Period
                                                        Common.ListFromDate.Add(fCreatedDate)
                                                        ' Every file's dates are recorded, including those
                                                        ' of files that fall outside the window.
                                                        Common.ListToDate.Add(fLastAccessedDate)
                                                        ' A file passes when its creation time or its last
                                                        ' write time lies inside the window. With a window
                                                        ' of day 10 to day 20, a file created on day 5 and
                                                        ' written on day 12 passes, while one created on day
                                                        ' 5 and written on day 25 does not, even though it
                                                        ' spans the window.
                                                        If (((fCreatedDate >= startDate) And (fCreatedDate <= endDate)) Or ((fLastAccessedDate <= endDate) And (fLastAccessedDate >= startDate))) Then
                                                            ' The index is raised before the call, so the first
                                                            ' matching file is passed as 1.
                                                            wfiLogFileCount += 1

                                                            ProcessLogDetails(wa, logFileName, iisLogDataValue, CInt(iis_version), alturl, StatusUpdater, wfiLogFileCount, nTotalItemCount, taskRunnerEventSource)

                                                        End If
                                                    Next


                                                    files = Nothing

                                                Else
                                                    ' The folder exists but holds no files. It is
                                                    ' recorded under _emptyLogFolders.
                                                    _hasMissingPaths = True
                                                    _emptyLogFolders.Add(iisLogPath)
                                                End If
                                            Else
                                                ' A missing folder is logged each time it is met,
                                                ' but it is added to _missingLogFolders only once.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", "The path specified " & iisLogPath & " does not exist.")
                                                _hasMissingPaths = True
                                                If _missingLogFolders.Contains(iisLogPath) = False Then
                                                    _missingLogFolders.Add(iisLogPath)
                                                End If
                                            End If

                                        End If
                                    Next

                                    wfeEntry = Nothing
                                    arrPath = Nothing
                                Next strWFE


                                iisLogPathString = Nothing

                            End If

                        Catch ex As Exception

                            ' A failure in one zone is logged and marks paths as missing, and the
                            ' loop continues with the next zone.
                            _hasMissingPaths = True
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", "Alturl", ex.Message)

                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors outside the per-zone try are only logged, and the method returns without
            ' rethrowing.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageUsageInformation()", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Counts log files dated inside the report window across all zones and servers, using the same
    ''' folder resolution and date test as GetPageUsageInformation. It returns 0 for Nothing. Exit
    ''' Function on cancellation returns the function's unset value, 0, and not the partial count.
    ''' </summary>
    Public Function GetLogFileCount(ByVal wa As SPWebApplication) As Integer
        Dim logFileCount As Integer = 0
        Dim EndDateInString As String = ""
        Dim iisLogDataValue As Object = Nothing
        Dim listAltUrlWeburl As New List(Of String)
        Dim endDate As DateTime
        Dim startDate As DateTime

        CommonFunctions.FindStartAndEndDate(startDate, endDate)

        Try
            If wa IsNot Nothing Then
                Dim alturl As SPAlternateUrl
                For Each alturl In wa.AlternateUrls
                    Dim UrlZone As SPUrlZone
                    ' The zone comes from FindUrlZone on the alternate URL itself, and zones are
                    ' deduplicated by their string form.
                    UrlZone = CommonFunctions.FindUrlZone(alturl.Uri.ToString())
                    If listAltUrlWeburl.Contains(CStr(UrlZone)) = False Then
                        listAltUrlWeburl.Add(CStr(UrlZone))

                        Dim url = wa.GetResponseUri(UrlZone).ToString()
                        Dim logfilePath As New DataTable("IISLogFilePathTable")
                        Dim iis_version As Long
                        CommonFunctions2.GetIisLogFilesPathFromXmlFile(url, logfilePath, iis_version)

                        If logfilePath.Rows.Count > 0 Then
                            Dim iisLogPathString As New Hashtable()
                            Dim wfeServer As String = ""
                            Dim iisLogDirectory As String = ""

                            For Each row As DataRow In logfilePath.Rows
                                wfeServer = row("Front-end Web Server")
                                iisLogDirectory = row("IIS log directory")
                                If iisLogPathString.ContainsKey(wfeServer) Then
                                    iisLogDirectory = iisLogPathString(wfeServer).ToString() + "|" + iisLogDirectory
                                    iisLogPathString.Remove(wfeServer)
                                    iisLogPathString.Add(row("Front-end Web Server"), iisLogDirectory)
                                Else
                                    iisLogPathString.Add(row("Front-end Web Server"), iisLogDirectory)
                                End If
                                wfeServer = ""
                                iisLogDirectory = ""
                            Next row

                            Dim strWFE As Object
                            For Each strWFE In iisLogPathString.Keys

                                Pelvera.PELMEDOR.Common.SharePointWebServerName = ""
                                Pelvera.PELMEDOR.Common.SharePointWebServerName = strWFE.ToString()

                                Dim strPath As String = iisLogPathString(strWFE).ToString()
                                Dim arrPath() As String
                                arrPath = strPath.Split("|"c)
                                Array.Sort(arrPath)
                                Dim wfeEntries As New ArrayList()
                                Dim iisLogPath As String
                                Dim i As Integer

                                For i = 0 To arrPath.Length - 1
                                    iisLogPath = ""
                                    Dim strPartialLogPath As String = arrPath(i)
                                    If LCase(strPartialLogPath).Contains(LCase("W3SVC" & iis_version)) Then
                                        iisLogPath = strPartialLogPath
                                    Else
                                        iisLogPath = Path.Combine(strPartialLogPath, "W3SVC" & iis_version)
                                    End If

                                    ' Missing folders are silently skipped here. Only
                                    ' GetPageUsageInformation logs and records them.
                                    If Not wfeEntries.Contains(LCase(iisLogPath)) Then
                                        If Directory.Exists(iisLogPath) Then
                                            wfeEntries.Add(LCase(iisLogPath))
                                            Dim files() As String = System.IO.Directory.GetFiles(iisLogPath)
                                            If files IsNot Nothing Then
                                                Dim f As String
                                                For Each f In files
                                                    ' Each file has its own try, so a file whose times
                                                    ' cannot be read is logged and left out of the count
                                                    ' while the loop goes on.
                                                    Try
                                                        If ShouldCancel() Then
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetNumberOfLogFileCount()", "Cancellation happened")
                                                            Exit Function
                                                        End If
                                                        Dim logFileName As String = f
                                                        Dim fCreatedDate As DateTime = File.GetCreationTime(logFileName)
                                                        Dim fLastAccessedDate As DateTime = File.GetLastWriteTime(logFileName)
                                                        If (((fCreatedDate >= startDate) And (fCreatedDate <= endDate)) Or ((fLastAccessedDate <= endDate) And (fLastAccessedDate >= startDate))) Then
                                                            logFileCount = logFileCount + 1
                                                        End If
                                                    Catch ex As Exception
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetNumberOfLogFileCount()", "Unable to proceed reading log files.")
                                                    End Try
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            Next strWFE
                        End If
                    End If
                Next
                Return logFileCount
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetNumberOfLogFileCount()", ex.Message)
        End Try
        ' After an exception is caught by the outer handler, the count gathered up to that point
        ' is returned.
        Return logFileCount
    End Function

    ''' <summary>
    '''function is used to find the IIS log file format
    ''' </summary>
    Private Function GetActiveLogFileFormat(ByVal webAppSettings As Object) As String
        ' The handler logs the error and resumes at the next statement. A failing GetObject or
        ' property read therefore leaves that module's id as Nothing instead of ending the
        ' function.
        On Error GoTo error_handler
        Dim Server As String = "LocalHost"
        Dim sModName1 As String = "NCSA Common Log File Format"
        Dim sModName2 As String = "Microsoft IIS Log File Format"
        Dim sModName3 As String = "W3C Extended Log File Format"
        Dim sModName4 As String = "ODBC Logging"
        Dim oModule As Object
        Dim sModType1 As Object
        Dim sModType2 As Object
        Dim sModType3 As Object
        Dim sModType4 As Object
        Dim sOut As String
        Dim oActLogModuleType As Object

        oModule = GetObject("IIS://" & Server & "/Logging/" & sModName1)
        sModType1 = oModule.LogModuleId
        oModule = GetObject("IIS://" & Server & "/Logging/" & sModName2)
        sModType2 = oModule.LogModuleId
        oModule = GetObject("IIS://" & Server & "/Logging/" & sModName3)
        sModType3 = oModule.LogModuleId
        oModule = GetObject("IIS://" & Server & "/Logging/" & sModName4)
        sModType4 = oModule.LogModuleId

        ' LogPluginClsid is read late-bound from the passed settings object and matched against
        ' the four ids in order, and the first equal case wins.
        oActLogModuleType = webAppSettings.LogPluginClsid

        Select Case oActLogModuleType
            ' A plugin id that could not be read matches no module.
            Case Nothing
                sOut = ""
            Case sModType1
                sOut = sModName1
            Case sModType2
                sOut = sModName2
            Case sModType3
                sOut = sModName3
            Case sModType4
                sOut = sModName4
            Case Else
                sOut = ""
        End Select

        sModType1 = Nothing
        sModType2 = Nothing
        sModType3 = Nothing
        sModType4 = Nothing
        oActLogModuleType = Nothing
        webAppSettings = Nothing
        ' Setting the function name and then calling Exit Function returns the matched module
        ' name, or "" when nothing matched.
        GetActiveLogFileFormat = sOut
        Exit Function
error_handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetActiveLogFileFormat()", Err.Number & vbTab & Err.Description)
        Resume Next
        GetActiveLogFileFormat = sOut
    End Function


    ''' <summary>
    ''' Progress starts at 0, and _totalCount is set to the number of content web applications.
    ''' Central Administration is processed after the loop and is not counted.
    ''' </summary>
    Private Sub CollectWebApplicationsInformation()
        ReportProgress("Connecting to SharePoint...", 0)

        Dim wa As SPWebApplication
        Dim webAppColl As SPWebApplicationCollection = Nothing
        wa = Nothing
        Dim webAppweburl As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)

        Try
            webAppColl = SPWebService.ContentService.WebApplications
            If webAppColl IsNot Nothing Then
                _totalCount = webAppColl.Count
                _processedCount = 0

                ' A try wraps each web application, so an exception in one web application is
                ' logged and the remaining ones are still listed.
                For Each wa In webAppColl
                    Try

                        _processedCount = _processedCount + 1
                        ' This keeps _totalCount at no less than 1.
                        If (_totalCount = 0) Then
                            _totalCount = 1
                        End If
                        ' The marquee is updated only when marquee text is set.
                        If String.IsNullOrEmpty(_marqueeText) = False Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If
                        CollectWebApplicationFeatures(wa)
                        ' Clearing wa after a success means the catch below logs an empty name
                        ' only when the failure happened before this line.
                        wa = Nothing
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()- Collect details for each web application", ex.Message & vbTab & If(wa IsNot Nothing, wa.Name, ""))
                    End Try
                Next
                ' Central Administration is not in the content service's collection.
                CollectWebApplicationFeatures(SPAdministrationWebApplication.Local)
                webAppColl = Nothing
            Else
                ' A missing collection is logged, and Central Administration is then skipped as
                ' well.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()", "Web application collection is nothing")
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Does nothing for Nothing. Name lookup and feature writing have separate tries, so when the
    ''' name cannot be read the features are still written under an empty name.
    ''' </summary>
    Private Sub CollectWebApplicationFeatures(ByVal wa As SPWebApplication)
        If wa IsNot Nothing Then

            Dim spFeaturescoll As SPFeatureCollection

            Dim waName As String = ""

            ' The zone of _targetUrl picks which response URL of Central Administration is used to
            ' derive its name.
            Dim webAppweburl As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
            Try
                ' Central Administration gets its name from GetCentralAdminName2 of its response URL in
                ' the zone of _targetUrl. Other web applications use wa.Name.
                If wa.IsAdministrationWebApplication Then
                    waName = CommonFunctions2.GetCentralAdminName2(wa.GetResponseUri(webAppweburl).ToString())
                Else
                    waName = wa.Name
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeatures()- get web application name", ex.Message & vbTab & wa.Name)
            End Try
            Try
                spFeaturescoll = wa.Features
                ' The features are written under the web application's name, with an empty string
                ' as the third argument.
                WriteFeaturesIntoTable(spFeaturescoll, waName, "")
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeatures()", ex.Message & vbTab & wa.Name)
            End Try
            spFeaturescoll = Nothing
        End If
    End Sub

#End Region

End Class
