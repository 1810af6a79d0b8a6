' Collects SharePoint farm settings and stores them as report rows: site collection quotas and
' locks, site workflow templates, managed paths, and unused-site notification and deletion
' settings, with a self-service site settings walker that passes each web application to
' SaveSelfServiceSiteSettings. Each Report method walks the farm's content web applications and
' then the local Central Administration web application. The two site-level reports do this only
' when _scopeMode is 1; otherwise they cover just the web application serving _targetUrl. A walker
' passes each web application or site collection to a Write method, which fills new rows of the
' shared _reportTable, pushes each through _reportAdapter and clears the table. The walkers share
' _totalCount, _processedCount, ShouldCancel and _marqueeText for progress, cancellation and the
' status marquee, and every method logs a failing statement and resumes with the next one.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Shpt = Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

#Region "Member variables"
#End Region

#Region "Report"

    ''' <summary>
    '''   Get the web application site collections quota and lock information from the farm.
    ''' </summary>
    Private Sub ReportSiteQuotasAndLocks()
        ' With On Error GoTo and Resume Next, a statement that raises an error is logged by the
        ' handler at the end, and execution continues at the statement after it. The loop
        ' therefore carries on past a single bad site collection.
        On Error GoTo Err

        Dim siteCollection As SPSite
        Dim siteCollections As Microsoft.SharePoint.Administration. SPSiteCollection
        Dim webApplication As Microsoft.SharePoint.Administration. SPWebApplication

        ' The zone derived from _targetUrl is used here only by the error handler, to show the web
        ' application's response URL for that zone.
        Dim urlZone As Microsoft.SharePoint.Administration. SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)

        ReportProgress("Connecting to SharePoint...", 0)
        Dim spWebApplications As Microsoft.SharePoint.Administration. SPWebApplicationCollection = Microsoft.SharePoint.Administration. SPWebService.ContentService.WebApplications

        ' A _scopeMode of 1 reports every site collection in the farm, including Central
        ' Administration. Any other value reports only the site collections of the web application
        ' that serves _targetUrl.
        If (_scopeMode = 1) Then
            _totalCount = spWebApplications.Count
            _processedCount = 0

            ' The shared permission-error flag is cleared before any CheckWebPermissions call in
            ' this run.
            Common.GUserPermissionError = False
            If Not spWebApplications Is Nothing Then
                For Each webApplication In spWebApplications
                    If Not webApplication Is Nothing Then

                        If (ShouldCancel()) Then
                            Exit Sub
                        End If

                        _processedCount = _processedCount + 1

                        ' This keeps the divisor for the percentage at least 1, so an empty
                        ' collection cannot cause a division by zero.
                        If _totalCount = 0 Then
                            _totalCount = 1
                        End If

                        Dim percentComplete As Integer = (CInt(_processedCount / _totalCount * 100))

                        siteCollections = webApplication.Sites
                        For Each siteCollection In siteCollections
                            If (ShouldCancel()) Then
                                Exit Sub
                            End If
                            ' The root web is opened only for the permission check and is disposed
                            ' before the row is written. Each open web stays alive only for its
                            ' own check.
                            Dim rootWeb As SPWeb = siteCollection.OpenWeb
                            CheckWebPermissions(rootWeb, webApplication, True)
                            rootWeb.Dispose()

                            If Not siteCollection Is Nothing Then
                                ' One row is written per site collection, and the site collection
                                ' is disposed right after its row is written.
                                WriteSiteQuotaRow(webApplication, siteCollection)
                                If Not String.IsNullOrEmpty(_marqueeText) Then
                                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                                End If
                            End If
                            siteCollection.Dispose()
                        Next
                    End If
                Next

                webApplication = Nothing
                siteCollections = Nothing
                siteCollection = Nothing

                ' The Central Administration web application is reached separately here, so its
                ' site collections are reported after the content web applications. This loop does
                ' not poll ShouldCancel or advance _processedCount.
                webApplication = Microsoft.SharePoint.Administration. SPAdministrationWebApplication.Local
                siteCollections = webApplication.Sites

                For Each siteCollection In siteCollections
                    If Not siteCollection Is Nothing Then
                        Dim rootWeb As SPWeb = siteCollection.OpenWeb
                        CheckWebPermissions(rootWeb, webApplication, True)
                        rootWeb.Dispose()
                        WriteSiteQuotaRow(webApplication, siteCollection)

                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If
                        siteCollection.Dispose()
                    End If

                Next
            End If
        Else
            Common.GUserPermissionError = False
            ' Lookup resolves the web application that serves the target URL, so any site URL
            ' inside it selects the whole web application.
            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))

            siteCollections = webApplication.Sites
            ' In single-application mode the progress total is the number of site collections
            ' rather than the number of web applications.
            _totalCount = siteCollections.Count
            _processedCount = 0

            For Each siteCollection In siteCollections

                Dim rootWeb As SPWeb = siteCollection.OpenWeb
                CheckWebPermissions(rootWeb, webApplication, True)
                rootWeb.Dispose()
                ' Cancellation is checked after the permission check. Exit For skips the remaining
                ' site collections and falls through to the normal exit.
                If (ShouldCancel()) Then
                    Exit For
                End If
                _processedCount = _processedCount + 1

                WriteSiteQuotaRow(webApplication, siteCollection)

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If

                If _totalCount = 0 Then
                    _totalCount = 1
                End If

                siteCollection.Dispose()
            Next

            siteCollections = Nothing

        End If

        spWebApplications = Nothing
        Exit Sub

Err:
        ' The log line names the method and includes the error number and description. When a web
        ' application is known, it adds that application's response URL for the zone; otherwise it
        ' uses the raw _targetUrl.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionQuotasAndLocksInformation()", Err.Number & vbTab & Err.Description & vbTab & If(webApplication Is Nothing, _targetUrl, webApplication.GetResponseUri(urlZone).ToString))
        Resume Next
    End Sub

    ''' <summary>
    '''   Writes the web application site collections quota and locks information into the database table.
    ''' </summary>
    ''' <param name="webApplication"> </param>
    ''' <param name="siteCollection"> </param>
    Private Sub WriteSiteQuotaRow(ByVal webApplication As Microsoft.SharePoint.Administration. SPWebApplication, ByVal siteCollection As SPSite)
        On Error GoTo Err

        ' isHeading is local and starts False on each call, so the progress message below is sent
        ' once for every site collection written.
        Dim isHeading As Boolean = False
        Dim strQuotaName As String

        If Not webApplication Is Nothing Then

            Dim parentRow As DataRow
            parentRow = _reportTable.NewRow()

            ' Rows for Central Administration take their display name from GetCentralAdminName2,
            ' applied to the response URL for the target zone. Other web applications use their
            ' configured Name.
            If webApplication.IsAdministrationWebApplication Then
                Dim urlZone As Microsoft.SharePoint.Administration. SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                parentRow.Item("Web Application") = CommonFunctions2.GetCentralAdminName2(webApplication.GetResponseUri(urlZone).ToString)
            Else
                parentRow.Item("Web Application") = webApplication.Name
            End If

            parentRow.Item("Site URL") = siteCollection.Url
            parentRow.Item("Owner Login Name") = siteCollection.Owner.LoginName

            Dim quotaTemplates As Microsoft.SharePoint.Administration. SPQuotaTemplateCollection = Microsoft.SharePoint.Administration. SPWebService.ContentService. QuotaTemplates
            ' The site's QuotaID is matched against the farm's quota templates, and the first
            ' match supplies the name. If no template matches, the label "Individual Quota" is
            ' kept, for example when a quota was set directly on the site collection.
            strQuotaName = "Individual Quota"
            For Each quotaTemplate As Microsoft.SharePoint.Administration. SPQuotaTemplate In quotaTemplates
                If siteCollection.Quota.QuotaID = quotaTemplate.QuotaID Then
                    strQuotaName = quotaTemplate.Name
                    Exit For
                End If
            Next
            parentRow.Item("Quota Template") = strQuotaName

            ' Byte counts are converted to megabytes and rounded to two decimals by formatting and
            ' parsing back. For example, 5368709120 bytes becomes 5368709120 / 1048576 = 5120,
            ' which formats as "5120.00" and is stored as 5120.
            parentRow.Item("Storage Maximum Level (in MB)") = CDbl(Format(siteCollection.Quota.StorageMaximumLevel / 1024 / 1024, "#.00"))

            ' Current usage comes from the site collection's Usage snapshot, while the maximum and
            ' warning levels come from its Quota.
            Dim siteCollectionQuotaCollection As SPSite.UsageInfo = siteCollection.Usage
            parentRow.Item("Current Storage Used (in MB)") = CDbl(Format(siteCollectionQuotaCollection.Storage / 1024 / 1024, "#.00"))

            parentRow.Item("Storage Warning Level (in MB)") = CDbl(Format(siteCollection.Quota.StorageWarningLevel / 1024 / 1024, "#.00"))
            parentRow.Item("Read Locked") = siteCollection.ReadLocked
            parentRow.Item("Write Locked") = siteCollection.WriteLocked

            _reportTable.Rows.Add(parentRow)
            If Not parentRow Is Nothing Then
                parentRow = Nothing
            End If

            ' Each row is sent to the database as soon as it is added, and the table is then
            ' emptied. The table never holds more than this one row, and a later failure cannot
            ' lose rows that are already saved.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If isHeading = False Then
                ReportProgress("Retrieving " & ReportName & " information for '" & webApplication.Name & "'", 0)
                isHeading = True
            End If

        End If
        Exit Sub

Err:
        ' The site URL is logged with the error, so a failure can be traced to the site collection
        ' that caused it.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionQuotasAndLocksInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & siteCollection.Url)
        Resume Next
    End Sub
    ''' <summary>
    '''   Get the web application site collections workflow templates information from the farm.
    ''' </summary>
    Private Sub ReportSiteWorkflowTemplates()
        On Error GoTo Err

        Dim siteCollection As SPSite
        Dim siteCollections As Microsoft.SharePoint.Administration. SPSiteCollection
        Dim web As SPWeb = Nothing
        Dim webApplication As Microsoft.SharePoint.Administration. SPWebApplication

        Dim urlZone As Microsoft.SharePoint.Administration. SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)

        ReportProgress("Connecting to SharePoint...", 0)
        Dim spWebApplications As Microsoft.SharePoint.Administration. SPWebApplicationCollection = Microsoft.SharePoint.Administration. SPWebService.ContentService.WebApplications

        ' This follows the same scope rule as the quota report: 1 means the whole farm plus
        ' Central Administration, and anything else means the web application for _targetUrl.
        If (_scopeMode = 1) Then
            _totalCount = spWebApplications.Count
            _processedCount = 0

            Common.GUserPermissionError = False
            If Not spWebApplications Is Nothing Then
                For Each webApplication In spWebApplications
                    If Not webApplication Is Nothing Then

                        If (ShouldCancel()) Then
                            Exit Sub
                        End If

                        _processedCount = _processedCount + 1

                        If _totalCount = 0 Then
                            _totalCount = 1
                        End If

                        siteCollections = webApplication.Sites
                        ' Here the marquee is signalled once per web application, before its site
                        ' collections are walked, instead of once per site collection.
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If

                        ' One root web is opened per site collection to check permissions, and
                        ' each is disposed as soon as its check is done.
                        For Each siteCollection In siteCollections
                            If (ShouldCancel()) Then
                                Exit Sub
                            End If
                            web = siteCollection.OpenWeb
                            CheckWebPermissions(web, webApplication, True)
                            web.Dispose()
                            web = Nothing
                            ' The site collection is disposed only when it is not Nothing. The
                            ' write and the dispose sit together inside this check.
                            If Not siteCollection Is Nothing Then
                                WriteWorkflowTemplateRows(webApplication, siteCollection)
                                siteCollection.Dispose()
                            End If

                        Next
                    End If
                Next

                webApplication = Nothing
                siteCollections = Nothing
                siteCollection = Nothing

                webApplication = Microsoft.SharePoint.Administration. SPAdministrationWebApplication.Local

                siteCollections = webApplication.Sites

                For Each siteCollection In siteCollections
                    If Not siteCollection Is Nothing Then
                        web = siteCollection.OpenWeb
                        CheckWebPermissions(web, webApplication, True)
                        web.Dispose()
                        web = Nothing
                        WriteWorkflowTemplateRows(webApplication, siteCollection)
                        siteCollection.Dispose()
                    End If

                Next

                siteCollections = Nothing
                webApplication = Nothing
            End If
        Else
            Common.GUserPermissionError = False

            ' Lookup picks the web application serving _targetUrl, so only its site collections
            ' are reported.
            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            siteCollections = webApplication.Sites


            _totalCount = siteCollections.Count
            _processedCount = 0
            ' Cancellation here exits the whole method; each root web is already disposed by then.
            For Each siteCollection In siteCollections
                If (ShouldCancel()) Then
                    ' The current site collection is released before leaving, because the normal
                    ' dispose further down the loop will not run.
                    siteCollection.Dispose()
                    Exit Sub
                End If

                _processedCount = _processedCount + 1
                If _totalCount = 0 Then
                    _totalCount = 1
                End If

                web = siteCollection.OpenWeb
                CheckWebPermissions(web, webApplication, True)
                web.Dispose()
                web = Nothing
                WriteWorkflowTemplateRows(webApplication, siteCollection)
                siteCollection.Dispose()

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If

            Next
            webApplication = Nothing
            siteCollections = Nothing

        End If

        ' On the normal path, every loop sets web back to Nothing after disposing it. Web is still
        ' set here only if an error between OpenWeb and Dispose was resumed past, and this
        ' releases that web.
        If Not web Is Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        Exit Sub

Err:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionWorkflowTemplatesInformation()", Err.Number & vbTab & Err.Description & vbTab & If(webApplication Is Nothing, _targetUrl, webApplication.GetResponseUri(urlZone).ToString))
        Resume Next
    End Sub
    ''' <summary>
    '''   Writes the web application site collections workflow templates information into the database table.
    ''' </summary>
    ''' <param name="webApplication"> </param>
    ''' <param name="siteCollection"> </param>
    Private Sub WriteWorkflowTemplateRows(ByVal webApplication As Microsoft.SharePoint.Administration. SPWebApplication, ByVal siteCollection As SPSite)
        On Error GoTo Err
        If Not webApplication Is Nothing Then

            ' A separate root web is opened here, independent of the one the caller used for the
            ' permission check. It is disposed after all of its templates have been written.
            Dim templateWeb As SPWeb = siteCollection.OpenWeb
            Dim workflowTemplates As Shpt.Workflow.SPWorkflowTemplateCollection = templateWeb.WorkflowTemplates

            ' The progress message is sent on the first template of each site collection. A site
            ' with no workflow templates writes no rows and sends no message.
            Dim isHeading As Boolean = False
            For Each wtp As Microsoft.SharePoint.Workflow.SPWorkflowTemplate In workflowTemplates
                Dim parentRow As DataRow
                parentRow = _reportTable.NewRow()
                If webApplication.IsAdministrationWebApplication Then
                    Dim urlZone As Microsoft.SharePoint.Administration. SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                    parentRow.Item("Web Application") = CommonFunctions2.GetCentralAdminName2(webApplication.GetResponseUri(urlZone).ToString)
                Else
                    parentRow.Item("Web Application") = webApplication.Name
                End If
                parentRow.Item("Site URL") = siteCollection.Url

                parentRow.Item("Workflow Template Name") = wtp.Name
                parentRow.Item("Description") = wtp.Description
                ' Association and running-instance counts are taken per template across the whole
                ' site collection through its WorkflowManager. Each template therefore costs two
                ' extra queries.
                parentRow.Item("Associations") = siteCollection.WorkflowManager.CountWorkflowAssociations(wtp, siteCollection)
                parentRow.Item("In Progress") = siteCollection.WorkflowManager.CountWorkflows(wtp, siteCollection)
                _reportTable.Rows.Add(parentRow)
                If Not parentRow Is Nothing Then
                    parentRow = Nothing
                End If

                ' Each template row is saved immediately and the table is cleared, as in the quota
                ' writer.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                If isHeading = False Then
                    ReportProgress("Retrieving " & ReportName & " information for '" & webApplication.Name & "'", 0)
                    isHeading = True
                End If
                wtp = Nothing
            Next

            workflowTemplates = Nothing
            templateWeb.Dispose()
        End If
        Exit Sub

Err:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionWorkflowTemplatesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & siteCollection.Url)
        Resume Next
    End Sub
    ''' <summary>
    '''   Get the web application managed path information from the farm.
    ''' </summary>
    Private Sub ReportManagedPaths()
        On Error GoTo Err
        ReportProgress("Connecting to SharePoint...", 0)
        Dim webApplication As Microsoft.SharePoint.Administration. SPWebApplication
        Dim spWebApplications As Microsoft.SharePoint.Administration. SPWebApplicationCollection = Microsoft.SharePoint.Administration. SPWebService.ContentService.WebApplications

        ' GetSharePointInstallPath2 is called once before any web application is processed.
        Dim extendedVS As String = GetSharePointInstallPath2()


        If Not spWebApplications Is Nothing Then
            ' Managed paths are reported for every content web application regardless of
            ' _scopeMode. This walker does not update _totalCount or _processedCount.
            For Each webApplication In spWebApplications
                If (ShouldCancel()) Then
                    Exit Sub
                End If
                WriteManagedPathRows(webApplication)

            Next
            webApplication = Nothing

            ' Central Administration's managed paths are written last, after the content web
            ' applications.
            webApplication = Microsoft.SharePoint.Administration. SPAdministrationWebApplication.Local
            WriteManagedPathRows(webApplication)

            spWebApplications = Nothing
        End If
        Exit Sub

Err:
        ' The handler logs webApplication.Name, which refers to whichever web application the loop
        ' had reached.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationManagedPath()", Err.Number & vbTab & Err.Description & vbTab & webApplication.Name)
        Resume Next
    End Sub
    ''' <summary>
    '''   Writes the web application managed path information into the database table.
    ''' </summary>
    ''' <param name="webApplication"> </param>
    Private Sub WriteManagedPathRows(ByVal webApplication As Microsoft.SharePoint.Administration. SPWebApplication)
        On Error GoTo Err

        ' This flag is reset before the prefix loop, so one progress message is sent per web
        ' application, and only when it has at least one managed path.
        Dim isHeading As Boolean

        If Not webApplication Is Nothing Then

            Dim strSiteCollectionName As String = ""
            ' The display name is resolved once per web application and reused on every row for
            ' its prefixes.
            If webApplication.IsAdministrationWebApplication Then
                Dim urlZone As Microsoft.SharePoint.Administration. SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                strSiteCollectionName = CommonFunctions2.GetCentralAdminName2(webApplication.GetResponseUri(urlZone).ToString)
            Else
                strSiteCollectionName = webApplication.Name
            End If

            Dim prefixes As Microsoft.SharePoint.Administration. SPPrefixCollection = webApplication.Prefixes

            isHeading = False
            For Each prefix As Microsoft.SharePoint.Administration. SPPrefix In prefixes
                Dim parentRow As DataRow
                parentRow = _reportTable.NewRow()
                parentRow.Item("Web Application") = strSiteCollectionName
                ' The total path count is repeated on every row. For example, a web application
                ' with 3 managed paths produces 3 rows, each showing "3".
                parentRow.Item("Number of Managed Paths") = prefixes.Count.ToString()
                ' A leading slash is added to the prefix name, so a prefix named "sites" is shown
                ' as "/sites".
                parentRow.Item("Managed Path Name") = "/" & prefix.Name
                parentRow.Item("Managed Path Type") = prefix.PrefixType.ToString

                _reportTable.Rows.Add(parentRow)
                If Not parentRow Is Nothing Then
                    parentRow = Nothing
                End If

                ' Each managed path row is saved and cleared individually, as in the other
                ' writers.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If isHeading = False Then
                    ReportProgress("Retrieving " & ReportName & " information for '" & webApplication.Name & "'", 0)
                    isHeading = True
                End If
            Next
        End If
        Exit Sub

Err:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationManagedPathIntoDB()", Err.Number & vbTab & Err.Description & vbTab & webApplication.Name)
        Resume Next
    End Sub
    ''' <summary>
    '''   Get the web application use confirmation and deletion information from the farm.
    ''' </summary>
    Private Sub ReportUseConfirmationAndDeletion()
        On Error GoTo Err

        ReportProgress("Connecting to SharePoint...", 0)
        Dim webApplication As Microsoft.SharePoint.Administration. SPWebApplication
        Dim spWebApplications As Microsoft.SharePoint.Administration. SPWebApplicationCollection = Microsoft.SharePoint.Administration. SPWebService.ContentService.WebApplications
        ' The progress total is the number of content web applications. Central Administration is
        ' written afterwards and is not counted.
        _totalCount = spWebApplications.Count
        _processedCount = 0

        If Not spWebApplications Is Nothing Then
            For Each webApplication In spWebApplications
                If (ShouldCancel()) Then
                    Exit Sub
                End If

                _processedCount = _processedCount + 1

                If _totalCount = 0 Then
                    _totalCount = 1
                End If

                Dim percentComplete As Integer = (CInt(_processedCount / _totalCount * 100))

                ' Exactly one row is written per web application, because these settings belong to
                ' the web application rather than to its sites.
                WriteUseConfirmationRow(webApplication)
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)

                End If
            Next
            webApplication = Nothing
            ' Central Administration's settings are written last, after the content web
            ' applications.
            webApplication = Microsoft.SharePoint.Administration. SPAdministrationWebApplication.Local
            WriteUseConfirmationRow(webApplication)
            spWebApplications = Nothing
            webApplication = Nothing
        End If
        Exit Sub

Err:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationUseConfirmationAndDeletionInformation()", Err.Number & vbTab & Err.Description & vbTab & webApplication.Name)
        Resume Next
    End Sub
    ''' <summary>
    '''   Writes the web application use confirmation and deletion information into the database table.
    ''' </summary>
    ''' <param name="webApplication"> </param>
    Private Sub WriteUseConfirmationRow(ByVal webApplication As Microsoft.SharePoint.Administration. SPWebApplication)
        On Error GoTo Err

        ' isHeading is local and starts False on each call, so the progress message is sent for
        ' every web application written.
        Dim isHeading As Boolean = False

        If Not webApplication Is Nothing Then
            Dim parentRow As DataRow
            parentRow = _reportTable.NewRow()
            If webApplication.IsAdministrationWebApplication Then
                Dim urlZone As Microsoft.SharePoint.Administration. SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                parentRow.Item("Web Application") = CommonFunctions2.GetCentralAdminName2(webApplication.GetResponseUri(urlZone).ToString)
            Else
                parentRow.Item("Web Application") = webApplication.Name
            End If

            parentRow.Item("Send Unused Site Collection E-Mail Notification") = webApplication.SendUnusedSiteCollectionNotifications
            ' Only the whole-day part of the notification period is stored. For example, a period
            ' of 90 days stores 90, and a period of 36 hours stores 1.
            parentRow.Item("Send Notifications After (in days)") = webApplication.UnusedSiteNotificationPeriod.Days
            parentRow.Item("Unconfirmed Site Collection Deletion Enabled") = webApplication.AutomaticallyDeleteUnusedSiteCollections
            ' This stores how many unused-site notifications are sent before an unconfirmed site
            ' collection is deleted, when automatic deletion is enabled.
            parentRow.Item("Number of Notifications Before Deletion") = webApplication.UnusedSiteNotificationsBeforeDeletion
            _reportTable.Rows.Add(parentRow)
            If Not parentRow Is Nothing Then
                parentRow = Nothing
            End If

            ' The single row is saved and the table cleared before the progress message is sent.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If isHeading = False Then
                ReportProgress("Retrieving " & ReportName & " information for '" & webApplication.Name & "'", 0)
                isHeading = True
            End If

        End If
        Exit Sub

Err:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & webApplication.Name)
        Resume Next
    End Sub
    ''' <summary>
    '''   Get the web application self service site management information from the farm.
    ''' </summary>
    Private Sub ReportSelfServiceSites()
        On Error GoTo Err

        ReportProgress("Connecting to SharePoint...", 0)
        Dim webApplication As Microsoft.SharePoint.Administration. SPWebApplication
        Dim spWebApplications As Microsoft.SharePoint.Administration. SPWebApplicationCollection = Microsoft.SharePoint.Administration. SPWebService.ContentService.WebApplications
        ' The progress total counts only content web applications. Central Administration is
        ' handled separately afterwards.
        _totalCount = spWebApplications.Count
        _processedCount = 0

        If Not spWebApplications Is Nothing Then
            For Each webApplication In spWebApplications
                If (ShouldCancel()) Then
                    Exit Sub
                End If

                _processedCount = _processedCount + 1

                If _totalCount = 0 Then
                    _totalCount = 1
                End If

                ' Each content web application, and then Central Administration, is passed to
                ' SaveSelfServiceSiteSettings in turn.
                SaveSelfServiceSiteSettings(webApplication)
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)

                End If
            Next
            webApplication = Nothing

            webApplication = Microsoft.SharePoint.Administration. SPAdministrationWebApplication.Local
            SaveSelfServiceSiteSettings(webApplication)

            spWebApplications = Nothing
        End If
        Exit Sub

Err:
        ' The web application name is logged with the error number and description.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSelfServiceSiteManagementInformation()", Err.Number & vbTab & Err.Description & vbTab & webApplication.Name)
        Resume Next
    End Sub
#End Region
End Class
