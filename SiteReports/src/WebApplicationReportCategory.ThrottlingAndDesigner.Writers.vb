' Writers moved out of WebApplicationReportCategory.FeaturesAndFileTypes.vb (Resource Throttling Settings and the two
' SharePoint Designer Settings reports). SiteUsageReports builds them into its
' WebApplicationReportCategory2; SiteReports' copy of the class is not built.
Partial Public Class WebApplicationReportCategory2

    ''' <summary>
    ''' Writes one resource-throttling row for each content web application and then one for the
    ''' central administration web application. WriteCancel is checked before each content web
    ''' application, and a True result exits before the central administration row. Errors are
    ''' logged with the current web application's name, and execution resumes at the next statement.
    ''' </summary>
    Private Sub ReportResourceThrottling()
        On Error GoTo ErrorHandler
        UpdateStatus("Connecting to SharePoint...", 0)
        Dim gspwebapp As SPWebApplication
        Dim GSPWebApplicationCollection As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        If Not GSPWebApplicationCollection Is Nothing Then
            For Each gspwebapp In GSPWebApplicationCollection
                If WriteCancel() Then Exit Sub
                WriteResourceThrottlingInfo(gspwebapp)
            Next
            gspwebapp = Nothing
            ' The central administration web application is not in the content service's
            ' collection, so it is written on its own after the loop.
            gspwebapp = SPAdministrationWebApplication.Local
            WriteResourceThrottlingInfo(gspwebapp)
            GSPWebApplicationCollection = Nothing
            gspwebapp = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationResourceThrottlingSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & gspwebapp.Name)
        Resume Next
    End Sub
    Private Sub WriteResourceThrottlingInfo(ByRef GspWebApp As SPWebApplication)
        ' Because the handler uses Resume Next, a property that throws skips only its own
        ' assignment; that column stays unset, and the row is still added and sent.
        On Error GoTo ErrorHandler
        ' A null web application writes no row.
        If Not GspWebApp Is Nothing Then
            Dim statusShown As Boolean = False
            Dim GDataTableRow As DataRow

            GDataTableRow = _reportTable.NewRow()
            ' Central administration is named through GetCentralAdminName2 from its response URL
            ' for the zone found from _siteUrl, and every other web application uses its Name.
            If GspWebApp.IsAdministrationWebApplication Then
                Dim GURLZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
                GDataTableRow("Web Application") = CommonFunctions2.GetCentralAdminName2(GspWebApp.GetResponseUri(GURLZone).ToString())
            Else
                GDataTableRow("Web Application") = GspWebApp.Name
            End If
            ' The list view threshold and its override for auditors and administrators are stored
            ' as the raw item counts.
            GDataTableRow("List View Threshold") = GspWebApp.MaxItemsPerThrottledOperation
            GDataTableRow("Object Model Override") = GspWebApp.AllowOMCodeOverrideThrottleSettings.ToString()
            GDataTableRow("List View Threshold for Auditors and Administrators") = GspWebApp.MaxItemsPerThrottledOperationOverride
            GDataTableRow("List View Lookup Threshold") = GspWebApp.MaxQueryLookupFields

            ' When the daily window is off, only "Disabled" is written, and the hour, minute and
            ' duration columns are left unset rather than set to zero.
            If GspWebApp.UnthrottledPrivilegedOperationWindowEnabled Then
                GDataTableRow("Daily Time Window for Large Queries") = "Enabled"
                GDataTableRow("Daily Unthrottled Operations Hour") = GspWebApp.DailyStartUnthrottledPrivilegedOperationsHour
                GDataTableRow("Daily Unthrottled Operations Minute") = GspWebApp.DailyStartUnthrottledPrivilegedOperationsMinute
                GDataTableRow("Daily Unthrottled Operations Duration") = GspWebApp.DailyUnthrottledPrivilegedOperationsDuration
            Else
                GDataTableRow("Daily Time Window for Large Queries") = "Disabled"
            End If
            GDataTableRow("Maximum Unique Permissions Per List") = GspWebApp.MaxUniquePermScopesPerList
            ' ChangeLogRetentionPeriod is a TimeSpan and only its Days component is stored, so 60
            ' days and 12 hours is written as 60.
            GDataTableRow("Change Log Retention Period") = GspWebApp.ChangeLogRetentionPeriod.Days
            ' The row is added, sent by Update and then cleared, so throttling rows do not pile up
            ' in the table between web applications.
            _reportTable.Rows.Add(GDataTableRow)
            GDataTableRow = Nothing
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            ' statusShown is local and starts False, so this status update runs once for every row
            ' written here.
            If statusShown = False Then
                UpdateStatus("Retrieving " & _reportName & " information for '" & GspWebApp.Name & "'", 0)
                statusShown = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationResourceThrottlingInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & GspWebApp.Name)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes the SharePoint Designer settings row of each content web application and then of the
    ''' central administration web application. Cancellation, ordering and error handling work the
    ''' same way as in ReportResourceThrottling.
    ''' </summary>
    Private Sub ReportContentDatabases2()
        On Error GoTo ErrorHandler
        UpdateStatus("Connecting to SharePoint...", 0)
        Dim gspwebapp As SPWebApplication
        Dim GSPWebApplicationCollection As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        If Not GSPWebApplicationCollection Is Nothing Then
            For Each gspwebapp In GSPWebApplicationCollection
                If WriteCancel() Then Exit Sub
                WriteDesignerSettingsInfo(gspwebapp)
            Next
            gspwebapp = Nothing
            gspwebapp = SPAdministrationWebApplication.Local
            WriteDesignerSettingsInfo(gspwebapp)
            GSPWebApplicationCollection = Nothing
            gspwebapp = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationContentDatabaseInformation()", Err.Number & vbTab & Err.Description & vbTab & gspwebapp.Name)
        Resume Next
    End Sub
    ''' <summary>
    ''' Builds one row of four Yes/No SharePoint Designer settings at web-application level, and
    ''' writes nothing for a null web application.
    ''' </summary>
    Private Sub WriteDesignerSettingsInfo(ByRef GspWebApp As SPWebApplication)
        On Error GoTo ErrorHandler
        Dim statusShown As Boolean = False
        If Not GspWebApp Is Nothing Then
            Dim GDataTableRow As DataRow
            GDataTableRow = _reportTable.NewRow()
            If GspWebApp.IsAdministrationWebApplication Then
                Dim GURLZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
                GDataTableRow("Web Application") = CommonFunctions2.GetCentralAdminName2(GspWebApp.GetResponseUri(GURLZone).ToString())
            Else
                GDataTableRow("Web Application") = GspWebApp.Name
            End If
            ' The Boolean setting becomes the string "True" or "False", which IIf's Boolean
            ' condition converts back, so True gives "Yes" and False gives "No". The last column
            ' passes its Boolean directly.
            GDataTableRow("Allow SharePoint Designer to be used in this Web Application") = IIf(GspWebApp.AllowDesigner.ToString(), "Yes", "No")
            GDataTableRow("Allow Site Collection Administrators to Detach Pages from the Site Template") = IIf(GspWebApp.AllowRevertFromTemplate.ToString(), "Yes", "No")
            GDataTableRow("Allow Site Collection Administrators to Customize Master Pages and Layout Pages") = IIf(GspWebApp.AllowMasterPageEditing.ToString(), "Yes", "No")
            GDataTableRow("Allow Site Collection Administrators to see the URL Structure of their Web Site") = IIf(GspWebApp.ShowURLStructure, "Yes", "No")
            _reportTable.Rows.Add(GDataTableRow)
            GDataTableRow = Nothing
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            ' statusShown starts False in each call, so the status line is posted after every row
            ' this method writes.
            If statusShown = False Then
                UpdateStatus("Retrieving " & _reportName & " information for '" & GspWebApp.Name & "'", 0)
                statusShown = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationResourceThrottlingInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & GspWebApp.Name)
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes each site collection's SharePoint Designer settings. When _reportScope is 1 it covers
    ''' every site collection of each content web application and then those of central
    ''' administration; otherwise it covers those of the web application looked up from _siteUrl.
    ''' For each site collection it opens a web, sets GUserError to True and runs
    ''' CheckWebPermissions, and WriteSiteCollectionSpdSettings then uses that flag to decide
    ''' whether to write a row.
    ''' </summary>
    Private Sub ReportSiteCollectionAdmins()
        On Error GoTo ErrorHandler
        Dim GUserError As Boolean
        Dim GSPSite As SPSite
        Dim GSPSiteCollection As SPSiteCollection
        Dim GSPWeb As SPWeb = Nothing
        Dim GSPWebApplication As SPWebApplication
        Dim GSPWebApplicationCollection As SPWebApplicationCollection
        ' The zone is computed once and is used only for the URL in the error log.
        Dim GURLZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
        If _reportScope = 1 Then
            GSPWebApplicationCollection = SPWebService.ContentService.WebApplications
            ' The shared permission-error flag is cleared before the scan.
            Common.GUserPermissionError = False
            UpdateStatus("Connecting to SharePoint...", 0)
            Common.GUserPermissionError = False
            If Not GSPWebApplicationCollection Is Nothing Then
                For Each GSPWebApplication In GSPWebApplicationCollection
                    If Not GSPWebApplication Is Nothing Then
                        ' In farm scope, cancellation is checked once per web application; in the
                        ' single-application branch it is checked once per site collection.
                        If WriteCancel() Then Exit Sub
                        GSPSiteCollection = GSPWebApplication.Sites
                        For Each GSPSite In GSPSiteCollection
                            If Not GSPSite Is Nothing Then
                                GSPWeb = GSPSite.OpenWeb()
                                ' GUserError is set back to True for every site, so a False left
                                ' by the previous site's check cannot suppress this one.
                                GUserError = True
                                CheckWebPermissions(GSPWeb, GSPWebApplication, GUserError)
                                WriteSiteCollectionSpdSettings(GSPWebApplication, GSPSite, GUserError)
                                If Not String.IsNullOrEmpty(_marqueeText) Then StatusUpdateSource.OnTaskRunnerMarquee(False)
                                ' Each SPSite produced by enumerating Sites is disposed once
                                ' its row has been handled, with the web opened from it.
                                GSPWeb.Dispose()
                                GSPWeb = Nothing
                                GSPSite.Dispose()
                            End If
                        Next
                    End If
                Next
                GSPWebApplication = Nothing
                GSPSiteCollection = Nothing
                GSPSite = Nothing
                ' Central administration's site collections are handled after all content web
                ' applications, with the same per-site steps.
                GSPWebApplication = SPAdministrationWebApplication.Local
                GSPSiteCollection = GSPWebApplication.Sites
                For Each GSPSite In GSPSiteCollection
                    If Not GSPSite Is Nothing Then
                        GSPWeb = GSPSite.OpenWeb()
                        GUserError = True
                        CheckWebPermissions(GSPWeb, GSPWebApplication, GUserError)
                        WriteSiteCollectionSpdSettings(GSPWebApplication, GSPSite, GUserError)
                        If Not String.IsNullOrEmpty(_marqueeText) Then StatusUpdateSource.OnTaskRunnerMarquee(False)
                        GSPWeb.Dispose()
                        GSPWeb = Nothing
                        GSPSite.Dispose()
                    End If
                Next
                GSPSiteCollection = Nothing
                GSPWebApplicationCollection = Nothing
            End If
        Else
            GSPWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))
            GSPSiteCollection = GSPWebApplication.Sites
            For Each GSPSite In GSPSiteCollection
                If WriteCancel() Then Exit Sub
                GSPWeb = GSPSite.OpenWeb()
                GUserError = True
                CheckWebPermissions(GSPWeb, GSPWebApplication, GUserError)
                WriteSiteCollectionSpdSettings(GSPWebApplication, GSPSite, GUserError)
                GSPWeb.Dispose()
                GSPWeb = Nothing
                GSPSite.Dispose()
            Next
            GSPSiteCollection = Nothing
        End If
        ' Webs are disposed inside the loops, so this only closes one that is still referenced
        ' afterwards.
        If Not GSPWeb Is Nothing Then
            GSPWeb.Close()
            GSPWeb.Dispose()
            GSPWeb = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' The logged URL is the current web application's response URL for the zone found at the
        ' start.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionAdministratorsInformation()", Err.Number & vbTab & Err.Description & vbTab & GSPWebApplication.GetResponseUri(GURLZone).ToString)
        Resume Next
    End Sub
    ''' <summary>
    ''' GEnd is the permission result from CheckWebPermissions; nothing is written when it is False
    ''' or when either argument is null.
    ''' </summary>
    Private Sub WriteSiteCollectionSpdSettings(ByRef GSPWebApp As SPWebApplication, ByRef gspsite As SPSite, ByVal GEnd As Boolean)
        On Error GoTo ErrorHandler
        Dim statusShown As Boolean = False
        If Not GSPWebApp Is Nothing And Not gspsite Is Nothing Then
            If GEnd = True Then
                Dim GDataTableRow As DataRow
                GDataTableRow = _reportTable.NewRow()
                If GSPWebApp.IsAdministrationWebApplication Then
                    Dim GURLZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
                    GDataTableRow("Web Application") = CommonFunctions2.GetCentralAdminName2(GSPWebApp.GetResponseUri(GURLZone).ToString())
                Else
                    GDataTableRow("Web Application") = GSPWebApp.Name
                End If
                GDataTableRow("Site Collection URL") = gspsite.Url
                ' These are the site-level counterparts of the web application settings, converted
                ' to Yes/No the same way as in WriteDesignerSettingsInfo.
                GDataTableRow("Allow Site Owners and Designers to use SharePoint Designer in this Site Collection") = IIf(gspsite.AllowDesigner.ToString(), "Yes", "No")
                GDataTableRow("Allow Site Owners and Designers to Detach Pages from the Site Definition") = IIf(gspsite.AllowRevertFromTemplate.ToString(), "Yes", "No")
                GDataTableRow("Allow Site Owners and Designers to Customize Master Pages and Layout Pages") = IIf(gspsite.AllowMasterPageEditing.ToString(), "Yes", "No")
                GDataTableRow("Allow Site Owners and Designers to See the Hidden URL structure of their Web Site") = IIf(gspsite.ShowURLStructure, "Yes", "No")
                _reportTable.Rows.Add(GDataTableRow)
                GDataTableRow = Nothing
                ' Add, Update and Clear keep this site collection's row from staying in the table
                ' for the next one.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If statusShown = False Then
                    UpdateStatus("Retrieving " & _reportName & " information for '" & GSPWebApp.Name & "'", 0)
                    statusShown = True
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ' The log line ends with the site collection URL instead of the web application name.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteSiteCollectionSPDSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & gspsite.Url)
        Resume Next
    End Sub
End Class
