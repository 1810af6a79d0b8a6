' Gathers SharePoint feature information for the report and counts IIS log files for a web
' application. CollectFeaturesForAllWebApplications walks every content web application and then
' Central Administration, and CollectWebApplicationFeatures passes each one's web-application
' features to WriteFeatureInfo with an empty site name. CollectSiteCollectionFeatures walks site
' collections, either across all web applications plus Central Administration or for the one web
' application found from _siteUrl, depending on _reportScope. For each site it runs
' CheckWebPermissions on the root web and then CollectSiteFeatures, which writes site-collection
' features together with the site URL. All paths poll Me.Cancel, take their URL zone from
' _siteUrl, and log exceptions instead of throwing, so a report is still produced when some
' objects fail.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.IO

Imports Pelvera.Office.Application.Logging

Partial Public Class WebApplicationReport
    Implements IPermissionReporter

    ''' <summary>
    ''' Counts the IIS log files of the web application that fall within the report date range.
    ''' </summary>
    ''' <param name="objSPWebApplication">SPWebApplication object</param>
    ''' <returns>The number of log files found.</returns>
    Public Function CountLogFiles(ByVal objSPWebApplication As SPWebApplication) As Integer
        Dim dtEndDate As DateTime
        Dim dtStartDate As DateTime
        Dim lngSiteId As Long
        Dim intLogFileCount As Integer = 0
        Dim sLogFiles() As String
        Dim sLogFilePath As String
        Dim sLogDirectory As String = ""
        Dim sWebApplicationUrl As String
        Dim lstUrlZones As New List(Of String)
        ' The start and end of the report date range are filled in here, and the file filter below
        ' compares against both bounds inclusively.
        Pelvera.PELMEDOR.CommonFunctions.FindStartAndEndDate(dtStartDate, dtEndDate)
        Dim objSPAlternateUrlCollection As SPAlternateUrlCollection
        Dim objSPUrlZone As Microsoft.SharePoint.Administration.SPUrlZone
        Dim dtLogFilePath As DataTable
        Dim htServerLogDirectories As Hashtable
        Dim sLogDirectories As String
        Dim sServerName As String
        Dim sDirectories() As String
        Dim alDirectories As ArrayList
        Dim sDirectory As String
        Dim dtCreationTime As DateTime
        Dim dtLastWriteTime As DateTime
        Try
            If Not objSPWebApplication Is Nothing Then
                objSPAlternateUrlCollection = objSPWebApplication.AlternateUrls
                'enumerate each alternate url and process each url zone only once
                For Each objSPAlternateUrl As SPAlternateUrl In objSPAlternateUrlCollection
                    ' Several alternate URLs can map to the same zone. lstUrlZones holds the
                    ' string form of each zone already handled, so for example two URLs that both
                    ' resolve to the Default zone produce only one pass of log lookups.
                    objSPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(objSPAlternateUrl.Uri.ToString)
                    If Not lstUrlZones.Contains(CStr(objSPUrlZone)) Then
                        lstUrlZones.Add(CStr(objSPUrlZone))
                        ' The public response URL for this zone is the key used to look up the IIS
                        ' log directory rows and the site id.
                        sWebApplicationUrl = objSPWebApplication.GetResponseUri(objSPUrlZone).ToString
                        dtLogFilePath = New DataTable("IISLogFilePathTable")
                        ' lngSiteId is not assigned anywhere else in this method, so the W3SVC
                        ' folder name built below uses whatever value it holds after this call.
                        CommonFunctions2.LoadIisLogFilesPath(sWebApplicationUrl, dtLogFilePath, lngSiteId)
                        ' A zone with no log path rows adds nothing to the count.
                        If dtLogFilePath.Rows.Count > 0 Then
                            'group the log directories by front-end web server
                            htServerLogDirectories = New Hashtable
                            sLogDirectories = ""
                            sServerName = ""
                            For Each drLogFilePath As DataRow In dtLogFilePath.Rows
                                ' Rows are merged per front-end server into one pipe-joined
                                ' string. For example, rows (WFE1, C:\Logs) and (WFE1, D:\Logs)
                                ' end up as the single entry WFE1 → "C:\Logs|D:\Logs".
                                sServerName = CStr(drLogFilePath("Front-end Web Server"))
                                sLogDirectories = CStr(drLogFilePath("IIS log directory"))
                                If htServerLogDirectories.ContainsKey(sServerName) Then
                                    ' The older value is removed and the combined string is added
                                    ' again because Hashtable.Add throws on a duplicate key.
                                    sLogDirectories = htServerLogDirectories(sServerName).ToString & "|" & sLogDirectories
                                    htServerLogDirectories.Remove(sServerName)
                                    htServerLogDirectories.Add(drLogFilePath("Front-end Web Server"), sLogDirectories)
                                Else
                                    htServerLogDirectories.Add(drLogFilePath("Front-end Web Server"), sLogDirectories)
                                End If
                                sServerName = ""
                                sLogDirectories = ""
                            Next
                            For Each objServerName As Object In htServerLogDirectories.Keys
                                Pelvera.PELMEDOR.Common.SharePointWebServerName = ""
                                ' The shared server name is set to the server whose directories
                                ' are about to be scanned, and it keeps that value until the next
                                ' server replaces it.
                                Pelvera.PELMEDOR.Common.SharePointWebServerName = objServerName.ToString
                                ' Splitting on the pipe undoes the join above and gives back one
                                ' entry per directory recorded for this server.
                                sDirectories = htServerLogDirectories(objServerName).ToString.Split("|"c)
                                Array.Sort(sDirectories)
                                ' The list of seen directories is rebuilt for each server, so
                                ' duplicates are removed only within one server's directories.
                                alDirectories = New ArrayList
                                For intIndex As Integer = 0 To sDirectories.Length - 1
                                    sLogDirectory = ""
                                    sDirectory = sDirectories(intIndex)
                                    ' The check ignores case. A path that already contains W3SVC
                                    ' plus the site id is used as it is; otherwise the site folder
                                    ' is appended. For example, with id 123, C:\Logs becomes
                                    ' C:\Logs\W3SVC123, while C:\Logs\W3SVC123 stays unchanged.
                                    If LCase(sDirectory).Contains(LCase("W3SVC" & CStr(lngSiteId))) Then
                                        sLogDirectory = sDirectory
                                    Else
                                        sLogDirectory = Path.Combine(sDirectory, "W3SVC" & CStr(lngSiteId))
                                    End If
                                    ' Paths are stored in lower case, so the same directory
                                    ' written with different casing is scanned only once.
                                    ' Directories that do not exist are skipped without raising an
                                    ' error.
                                    If Not alDirectories.Contains(LCase(sLogDirectory)) AndAlso Directory.Exists(sLogDirectory) Then
                                        alDirectories.Add(LCase(sLogDirectory))
                                        sLogFiles = Directory.GetFiles(sLogDirectory)
                                        If Not sLogFiles Is Nothing Then
                                            For Each sLogFile As String In sLogFiles
                                                Try
                                                    ' Cancellation is checked before each file. Exit
                                                    ' Function returns the implicit return value, which
                                                    ' this method never assigns, so a cancelled run
                                                    ' returns 0 rather than the partial count.
                                                    If Me.Cancel Then
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetNumberOfLogFileCount()", "Cancellation happened")
                                                        Exit Function
                                                    End If
                                                    sLogFilePath = sLogFile
                                                    dtCreationTime = File.GetCreationTime(sLogFilePath)
                                                    dtLastWriteTime = File.GetLastWriteTime(sLogFilePath)
                                                    'count the log file if it was created or last written within the date range
                                                    If (dtCreationTime >= dtStartDate And dtCreationTime <= dtEndDate) Or (dtLastWriteTime <= dtEndDate And dtLastWriteTime >= dtStartDate) Then
                                                        intLogFileCount = intLogFileCount + 1
                                                    End If
                                                Catch ex As Exception
                                                    ' A file whose timestamps cannot be read is logged
                                                    ' and skipped, and counting continues with the next
                                                    ' file.
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetNumberOfLogFileCount()", "Unable to proceed reading log files.")
                                                End Try
                                            Next
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                Next
                ' This is reached after every zone has been processed. A null web application
                ' skips to the final Return and yields 0.
                Return intLogFileCount
            End If
        Catch ex As Exception
            ' When the outer loop fails, the error is logged and the count gathered up to that
            ' point is returned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetNumberOfLogFileCount()", ex.Message)
        End Try
        Return intLogFileCount
    End Function

    ''' <summary>
    ''' Retrieves the current Log File Format for a passed Web Application.
    ''' </summary>
    ''' <param name="sp_WebApp">The Web Application object.</param>
    ''' <returns>A String (of the log file format), or an empty string</returns>
    Private Function GetActiveLogFileFormat(ByVal sp_WebApp) As String
        ' sp_WebApp and the ID variables are untyped, so LogModuleId and LogPluginClsid are
        ' resolved at run time through late binding.
        Dim objWebAppConfig As Object
        Dim sLogFormat As String

        'Get the active log file format of the Web Application in SharePoint
        On Error GoTo ErrHandler

        Const sSERVER_NAME As String = "LocalHost" 'The name of the Web Server
        Const sNCSA_Common_Log As String = "NCSA Common Log File Format"
        Dim sMicrosoft_IIS_Log As String = "Microsoft IIS Log File Format"
        Dim sW3C_Extend_Log As String = "W3C Extended Log File Format"
        Dim sOdbcLog As String = "ODBC Logging"

        Dim varXXXX_Common_Log_ID, varMicrosoft_IIS_Log_ID, varW3C_Extend_Log_ID, varOdbc_Log_ID
        Dim varWebAppLogID

        objWebAppConfig = GetObject("IIS://" & sSERVER_NAME & "/Logging/" & sNCSA_Common_Log)
        varXXXX_Common_Log_ID = objWebAppConfig.LogModuleId

        objWebAppConfig = GetObject("IIS://" & sSERVER_NAME & "/Logging/" & sMicrosoft_IIS_Log)
        varMicrosoft_IIS_Log_ID = objWebAppConfig.LogModuleId

        objWebAppConfig = GetObject("IIS://" & sSERVER_NAME & "/Logging/" & sW3C_Extend_Log)
        varW3C_Extend_Log_ID = objWebAppConfig.LogModuleId

        objWebAppConfig = GetObject("IIS://" & sSERVER_NAME & "/Logging/" & sOdbcLog)
        varOdbc_Log_ID = objWebAppConfig.LogModuleId

        ' The web application's log plugin id is compared against the four module ids read above.
        ' The first one that matches gives the format name.
        varWebAppLogID = sp_WebApp.LogPluginClsid

        'Find the appropriate Log id match. An id that could not be read matches none.
        If IsNothing(varWebAppLogID) Then
            sLogFormat = ""
        ElseIf varWebAppLogID = varXXXX_Common_Log_ID Then
            sLogFormat = sNCSA_Common_Log
        ElseIf varWebAppLogID = varMicrosoft_IIS_Log_ID Then
            sLogFormat = sMicrosoft_IIS_Log
        ElseIf varWebAppLogID = varW3C_Extend_Log_ID Then
            sLogFormat = sW3C_Extend_Log
        ElseIf varWebAppLogID = varOdbc_Log_ID Then
            sLogFormat = sOdbcLog
        Else
            ' A plugin id that matches none of the four modules also gives an empty string.
            sLogFormat = ""
        End If
        ' The COM and late-bound references are cleared before returning.
        objWebAppConfig = Nothing
        varXXXX_Common_Log_ID = Nothing
        varMicrosoft_IIS_Log_ID = Nothing
        varW3C_Extend_Log_ID = Nothing
        varOdbc_Log_ID = Nothing
        varWebAppLogID = Nothing
        sp_WebApp = Nothing
        Return sLogFormat
' The handler sits after the normal Return, so it is reached only through On Error GoTo. Resume
' Next sends control back into the body of the method.
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetActiveLogFileFormat()", "" & Err.Number & vbTab & Err.Description)
        Resume Next
        Return sLogFormat
    End Function


    ''' <summary>
    ''' collect the default SharePoint central Admin and Web application features
    ''' against the web appication
    ''' </summary>
    Private Sub CollectFeaturesForAllWebApplications()
        Dim objSPWebApplicationCollection As SPWebApplicationCollection = Nothing
        Dim objSPWebApplication As SPWebApplication = Nothing
        Dim objSPUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

        ' Progress is reported at 0 while the farm's web applications are being fetched.
        Me.Status("Connecting to SharePoint...", 0)
        'Webapplication name getting from the user preference is the web application url. So, using the FindUrlZone function the
        'appropriate UrlZone object is getting
        objSPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
        Try
            ' The content service's collection holds the content web applications. Central
            ' Administration is collected separately after this loop.
            objSPWebApplicationCollection = SPWebService.ContentService.WebApplications()
            If Not objSPWebApplicationCollection Is Nothing Then
                'Enumerates Objects of all the WebApplication in the collection and get the information of webapplicaiton by calling the function
                ' A try wraps each web application, so an exception in one web application is
                ' logged and the remaining ones are still collected.
                For Each objSPWebApplication In objSPWebApplicationCollection
                    Try
                        Me.Status("Retrieving " & _reportName & " information for '" & objSPWebApplication.Name & "'", 0)
                        CollectWebApplicationFeatures(objSPWebApplication)
                    Catch ex As Exception
                        ' The failing web application's name is logged with the message when the
                        ' reference is available, and the loop continues with the next one.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()- Collect details for each web application", ex.Message & vbTab & If(objSPWebApplication IsNot Nothing, objSPWebApplication.Name, ""))
                    End Try
                Next
                Try
                    ' Central Administration has its own try, so a failure here does not undo the
                    ' features already collected from the content web applications.
                    objSPWebApplication = SPAdministrationWebApplication.Local
                    CollectWebApplicationFeatures(objSPWebApplication)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()- central admin", ex.Message)
                End Try
                objSPWebApplicationCollection = Nothing
            Else
                ' Nothing is collected when the farm returns no collection; only a log entry is
                ' written.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()", "Web application collection is nothing")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeaturesInformation()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' collect the default web application feature -(feature stapled to content web application)
    ''' </summary>
    ''' <param name="objSPWebApplication">SPWebApplication object</param>
    Private Sub CollectWebApplicationFeatures(ByVal objSPWebApplication As SPWebApplication)
        ' A null web application writes nothing.
        If Not objSPWebApplication Is Nothing Then
            Dim objSPFeatureCollection As SPFeatureCollection
            Dim sWebApplicationName As String = ""
            Dim objSPUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

            'get the url zone of the webapplication
            objSPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
            Try
                'if webapplication is centraladmin, get webapplication url else get webapplication name(content web application)
                If objSPWebApplication.IsAdministrationWebApplication Then
                    sWebApplicationName = CommonFunctions2.GetCentralAdminName2(objSPWebApplication.GetResponseUri(objSPUrlZone).ToString)
                Else
                    sWebApplicationName = objSPWebApplication.Name
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeatures()- get web application name", ex.Message & vbTab & objSPWebApplication.Name)
            End Try
            Try
                'get the features of webapplication and call the function WriteFeatureInfo to collect feature information
                objSPFeatureCollection = objSPWebApplication.Features
                ' An empty site name marks these rows as web-application scope rather than
                ' site-collection scope.
                WriteFeatureInfo(objSPFeatureCollection, sWebApplicationName, "")
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationFeatures()", ex.Message & vbTab & objSPWebApplication.Name)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Get the default web application feature - feature activated on each site collection 
    ''' </summary>
    Private Sub CollectSiteCollectionFeatures()
        Dim objSPSite As SPSite = Nothing
        Dim objSPSiteCollection As SPSiteCollection
        Dim objSPWebApplication As SPWebApplication = Nothing
        Dim objSPWebApplicationCollection As SPWebApplicationCollection
        Dim objSPUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

        objSPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
        Me.Status("Connecting to SharePoint...", 0)
        'if webapp. config is All web applications
        If _reportScope = 1 Then
            Try
                objSPWebApplicationCollection = SPWebService.ContentService.WebApplications()
                If Not objSPWebApplicationCollection Is Nothing Then
                    ' The total is one more than the number of content web applications.
                    ProgressTotal = objSPWebApplicationCollection.Count + 1
                    ' The processed counter and the shared permission-error flag are reset before
                    ' this run's permission checks.
                    _processedSiteCount = 0
                    Pelvera.PELMEDOR.Common.GUserPermissionError = False
                    Try
                        'get the webapplication from webapplication collection
                        For Each objSPWebApplication In objSPWebApplicationCollection
                            If Me.Cancel Then
                                Exit For
                            End If
                            If Not objSPWebApplication Is Nothing Then
                                ' _processedSiteCount is increased once per web application, not
                                ' once per site collection.
                                _processedSiteCount = _processedSiteCount + 1
                                If ProgressTotal = 0 Then
                                    ProgressTotal = 1
                                End If
                                'get the site collections in webapplication
                                objSPSiteCollection = objSPWebApplication.Sites
                                If Not objSPSiteCollection Is Nothing Then
                                    Try
                                        'enumerates the each site in sitecollection
                                        For Each objSPSite In objSPSiteCollection
                                            If Me.Cancel Then
                                                Exit For
                                            End If
                                            ' The root web is opened only for the permission
                                            ' check. The Using block disposes it before the
                                            ' features are collected.
                                            Using rootWeb As SPWeb = objSPSite.OpenWeb
                                                CheckWebPermissions(rootWeb, objSPWebApplication, True)
                                            End Using
                                            If Not objSPSite Is Nothing Then
                                                'get the site collection feature
                                                CollectSiteFeatures(objSPWebApplication, objSPSite)
                                                ' Each SPSite from the enumeration is disposed once
                                                ' its features have been written.
                                                objSPSite.Dispose()
                                            End If
                                        Next
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get site in site collection", ex.Message & vbTab & objSPSite.Url)
                                        If Not objSPSite Is Nothing Then
                                            objSPSite.Dispose()
                                            objSPSite = Nothing
                                        End If
                                    End Try
                                    objSPSiteCollection = Nothing
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get webapplication in webapplication collection", ex.Message & vbTab & objSPWebApplication.GetResponseUri(objSPUrlZone).ToString)
                    End Try
                    objSPWebApplicationCollection = Nothing
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()", ex.Message & vbTab & If(objSPWebApplication IsNot Nothing, objSPWebApplication.GetResponseUri(objSPUrlZone).ToString, ""))
            End Try
            objSPWebApplication = Nothing
            objSPSiteCollection = Nothing
            ' The last site reference is closed and disposed and the variable is cleared before it
            ' is reused for the Central Administration sites.
            If Not objSPSite Is Nothing Then
                objSPSite.Close()
                objSPSite.Dispose()
                objSPSite = Nothing
            End If
            Try
                ' Central Administration's site collections go through the same permission check
                ' and feature collection steps, but they do not increase _processedSiteCount.
                objSPWebApplication = SPAdministrationWebApplication.Local
                objSPSiteCollection = objSPWebApplication.Sites
                If Not objSPSiteCollection Is Nothing Then
                    Try
                        'enumerates each site in sitecollection
                        For Each objSPSite In objSPSiteCollection
                            If Me.Cancel Then
                                Exit For
                            End If
                            If Not objSPSite Is Nothing Then
                                Using rootWeb As SPWeb = objSPSite.OpenWeb
                                    CheckWebPermissions(rootWeb, objSPWebApplication, True)
                                End Using
                                CollectSiteFeatures(objSPWebApplication, objSPSite)
                                objSPSite.Dispose()
                            End If
                        Next
                    Catch ex As Exception
                        ' A failing Central Administration site ends that loop; the exception is
                        ' logged with the web application's response URL.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get each site central admin", ex.Message & vbTab & objSPWebApplication.GetResponseUri(objSPUrlZone).ToString)
                    End Try
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get central admin", ex.Message & vbTab & objSPWebApplication.GetResponseUri(objSPUrlZone).ToString)
            End Try
            objSPWebApplication = Nothing
            objSPSiteCollection = Nothing
            If Not objSPSite Is Nothing Then
                objSPSite.Close()
                objSPSite.Dispose()
                objSPSite = Nothing
            End If
        Else
            ' In the single web application branch, the shared permission-error flag is cleared
            ' before the checks, but the progress total and counter are left unchanged.
            Pelvera.PELMEDOR.Common.GUserPermissionError = False
            Try
                'get webapplication based on url
                objSPWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))
                objSPSiteCollection = objSPWebApplication.Sites
                Try
                    'enumerate the site in sitecollection
                    For Each objSPSite In objSPSiteCollection
                        ' In this branch, the permission check runs before the cancellation test,
                        ' so the site being processed when Cancel is set still has its root web
                        ' checked.
                        Using rootWeb As SPWeb = objSPSite.OpenWeb
                            CheckWebPermissions(rootWeb, objSPWebApplication, True)
                        End Using
                        If Me.Cancel Then
                            Exit For
                        End If
                        'get the site feature
                        CollectSiteFeatures(objSPWebApplication, objSPSite)
                        ' The site is disposed after its features have been written, matching the
                        ' all-web-applications branch.
                        objSPSite.Dispose()
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()- for connected webapplication, get site in site collection", ex.Message & vbTab & objSPSite.Url)
                End Try
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()- for connected webapplication", ex.Message & vbTab & _siteUrl)
            End Try
            objSPWebApplication = Nothing
            objSPSiteCollection = Nothing
            ' The last enumerated site reference is closed and disposed before the method ends.
            If Not objSPSite Is Nothing Then
                objSPSite.Close()
                objSPSite.Dispose()
                objSPSite = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' collect the webapplication site collection features information
    ''' </summary>
    ''' <param name="objSPWebApplication">Spwebapplication object</param>
    ''' <param name="objSPSite">SpSite object</param>
    Private Sub CollectSiteFeatures(ByVal objSPWebApplication As SPWebApplication, ByVal objSPSite As SPSite)
        ' A null web application writes nothing, even when the site is valid.
        If Not objSPWebApplication Is Nothing Then
            Dim objSPFeatureCollection As SPFeatureCollection
            Dim sSiteName As String
            Dim sWebApplicationName As String = ""
            sSiteName = ""
            Dim objSPUrlZone As Microsoft.SharePoint.Administration.SPUrlZone

            'get the url zone of the webapplication
            objSPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
            Try
                'if webapplication is centraladmin, get webapplication url else get webapplication name(content web application)
                If objSPWebApplication.IsAdministrationWebApplication Then
                    sWebApplicationName = CommonFunctions2.GetCentralAdminName2(objSPWebApplication.GetResponseUri(objSPUrlZone).ToString)
                Else
                    sWebApplicationName = objSPWebApplication.Name
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeatures()-get webapplication name", ex.Message & vbTab & objSPWebApplication.GetResponseUri(objSPUrlZone).ToString)
            End Try
            Try
                'get the site url
                sSiteName = objSPSite.Url
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeatures()-get site url", ex.Message)
            End Try
            Try
                'get the site collection feature
                objSPFeatureCollection = objSPSite.Features
                ' Passing the site URL as the third argument marks these rows as site-collection
                ' scope.
                WriteFeatureInfo(objSPFeatureCollection, sWebApplicationName, sSiteName)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeatures()", ex.Message & vbTab & objSPWebApplication.Name)
            End Try
        End If
    End Sub


End Class
