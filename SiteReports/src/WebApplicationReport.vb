' Builds SharePoint farm reports on site collection quotas and locks, workflow templates,
' unused-site confirmation, self-service site creation and general web application settings, and
' writes them to a database one row at a time through a shared DataTable and SqlDataAdapter. Each
' Export method walks the content web applications and then the local central administration
' application, and hands each web application or site collection to its matching Save method. The
' two site-collection reports can instead look up only the application at _siteUrl when
' _reportScope is not 1. Each Save method fills a new row of _reportTable, adds it, calls
' _reportAdapter.Update and clears the rows, so the table must already carry the active report's
' columns. Every method uses On Error with Resume Next, so a failing call is logged under the
' report category and execution continues at the following statement.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging


Partial Public Class WebApplicationReport
    Implements IPermissionReporter

    ''' <summary>
    ''' URL that picks the single web application when _reportScope is not 1. It is also passed to
    ''' CommonFunctions.FindUrlZone to choose the zone whose response URI names the central
    ''' administration application and appears in error logs.
    ''' </summary>
    Private _siteUrl As String
    ''' <summary>
    ''' Inserted into the progress message sent through UpdateTaskExplorer after a row is saved.
    ''' </summary>
    Private _reportName As String
    ''' <summary>
    ''' Only tested for being non-empty; when it is, the quota report calls
    ''' OnTaskRunnerMarquee(False) after each central administration site collection.
    ''' </summary>
    Private _marqueeText As String
    ''' <summary>
    ''' Incremented only in the quota report's single-application path, once for each site
    ''' collection that passes the cancel check; nothing else here changes it.
    ''' </summary>
    Private _processedSiteCount As Integer
    ''' <summary>
    ''' 1 selects every content web application plus central administration; any other value limits
    ''' the quota and workflow reports to the application at _siteUrl. The use-confirmation,
    ''' self-service and general-settings reports do not read it.
    ''' </summary>
    Private _reportScope As Integer
    ''' <summary>
    ''' Staging table shared by all Save methods and emptied after every save, so it carries one row
    ''' at a time. Its columns must include each name the active Save method writes; otherwise the
    ''' assignment raises, is logged, and that column is skipped.
    ''' </summary>
    Private _reportTable As DataTable
    ''' <summary>
    ''' Update is called once per staged row to write it to the database before the table is
    ''' cleared.
    ''' </summary>
    Private _reportAdapter As SqlDataAdapter

    ''' <summary>
    ''' Quota and lock report: for each site collection in scope, opens its root web for
    ''' CheckWebPermissions, then passes the site to SaveQuotasAndLocks and disposes it.
    ''' </summary>
    Private Sub ExportQuotasAndLocks()

        On Error GoTo ErrHandler

        ' The progress value stays at 0 throughout; only the message text changes.
        UpdateTaskExplorer("Connecting to SharePoint...", 0)

        Dim siteCollection As SPSite
        Dim spWebApplication As SPWebApplication
        Dim spWebApplicationsColl As SPWebApplicationCollection
        Dim spSiteAdminCollection As SPSiteCollection
        Dim currentZone As SPUrlZone
        spWebApplicationsColl = SPWebService.ContentService.WebApplications
        Dim enumSiteColl As IEnumerator

        ' Check Whether All Web Applications is Selected 
        ' 1 for All Web Applications else specific Web Application
        If _reportScope = 1 Then

            ' The shared permission-error flag is reset before any CheckWebPermissions call in
            ' this run, in both scope branches.
            Common.GUserPermissionError = False
            If Not spWebApplicationsColl Is Nothing Then
                Dim spWebApplicationEnum As IEnumerator(Of SPWebApplication)
                spWebApplicationEnum = spWebApplicationsColl.GetEnumerator
                While spWebApplicationEnum.MoveNext
                    spWebApplication = spWebApplicationEnum.Current()

                    ' To check webapplication is not null
                    If Not spWebApplication Is Nothing Then

                        ' Cancellation is polled before each web application and again before each
                        ' site collection; Exit Sub returns at once and skips the central
                        ' administration pass.
                        If CheckReportCancel() Then

                            Exit Sub

                        End If

                        ' To get all site collections in Web application

                        spSiteAdminCollection = spWebApplication.Sites
                        ' Each SPSite yielded by the Sites enumerator is disposed after its row is
                        ' saved, and the enumerator itself is disposed below when it implements
                        ' IDisposable.
                        enumSiteColl = spSiteAdminCollection.GetEnumerator
                        While enumSiteColl.MoveNext
                            siteCollection = enumSiteColl.Current
                            If CheckReportCancel() Then
                                Exit Sub
                            End If
                            ' The root web is opened only for the permission check and disposed
                            ' straight away; SaveQuotasAndLocks reads site-level properties and
                            ' needs no web.
                            Dim rootWeb As SPWeb = siteCollection.OpenWeb
                            CheckWebPermissions(rootWeb, spWebApplication, True)
                            rootWeb.Dispose()
                            If Not siteCollection Is Nothing Then
                                SaveQuotasAndLocks(spWebApplication, siteCollection)
                                siteCollection.Dispose()
                            End If
                        End While
                        If TypeOf enumSiteColl Is IDisposable Then
                            TryCast(enumSiteColl, IDisposable).Dispose()
                        End If

                    End If
                End While
                If spWebApplicationEnum Is Nothing = False Then
                    spWebApplicationEnum.Dispose()
                End If
                ' The variables are cleared before being reused for central administration, which
                ' comes from SPAdministrationWebApplication.Local rather than the content service
                ' collection.
                spWebApplication = Nothing
                spSiteAdminCollection = Nothing
                siteCollection = Nothing

                ' To get site collection for central admin web application

                spWebApplication = SPAdministrationWebApplication.Local

                spSiteAdminCollection = spWebApplication.Sites
                Dim spSiteEnum As IEnumerator

                spSiteEnum = spSiteAdminCollection.GetEnumerator()
                ' The central administration loop has no cancel check, so once the content
                ' applications finish, all of its site collections are processed.
                While spSiteEnum.MoveNext()
                    siteCollection = spSiteEnum.Current
                    If Not siteCollection Is Nothing Then

                        Dim rootWeb As SPWeb = siteCollection.OpenWeb
                        CheckWebPermissions(rootWeb, spWebApplication, True)
                        rootWeb.Dispose()

                        SaveQuotasAndLocks(spWebApplication, siteCollection)
                        ' Stops the task runner marquee after each central administration site,
                        ' but only when marquee text was set.
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)

                        End If

                        siteCollection.Dispose()
                    End If

                End While
                If TypeOf spSiteEnum Is IDisposable Then
                    TryCast(spSiteEnum, IDisposable).Dispose()
                End If
                spWebApplication = Nothing
                spSiteAdminCollection = Nothing

                spWebApplicationsColl = Nothing

            End If

        Else

            ' Single-application scope: _siteUrl must be an absolute URL because it goes through
            ' New Uri, and SPWebApplication.Lookup maps it to the application that serves it.
            Common.GUserPermissionError = False

            ' To get site collection for specific web application

            spWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))
            spSiteAdminCollection = spWebApplication.Sites

            Dim spSiteEnum As IEnumerator = spSiteAdminCollection.GetEnumerator()

            While spSiteEnum.MoveNext()
                siteCollection = spSiteEnum.Current

                Dim rootWeb As SPWeb = siteCollection.OpenWeb
                CheckWebPermissions(rootWeb, spWebApplication, True)
                rootWeb.Dispose()
                ' Here the cancel check follows the permission check and disposes the current site
                ' before leaving the loop, so control still reaches the enumerator disposal below.
                If CheckReportCancel() Then
                    siteCollection.Dispose()
                    Exit While
                End If

                ' Counted before saving, so a site whose save fails and is logged still counts as
                ' processed.
                _processedSiteCount += 1

                SaveQuotasAndLocks(spWebApplication, siteCollection)


                siteCollection.Dispose()

            End While
            If TypeOf spSiteEnum Is IDisposable Then
                TryCast(spSiteEnum, IDisposable).Dispose()
            End If
            spSiteAdminCollection = Nothing
            spWebApplication = Nothing
        End If
        Exit Sub

ErrHandler:

        ' The zone comes from _siteUrl even when the failing application is a different one. The
        ' log carries that application's response URI, or _siteUrl if none is assigned yet. Resume
        ' Next then continues after the failing statement, so one bad site does not end the
        ' report.
        currentZone = CommonFunctions.FindUrlZone(_siteUrl)

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionQuotasAndLocksInformation()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 If(spWebApplication Is Nothing, _siteUrl, spWebApplication.GetResponseUri(currentZone).ToString()))

        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row per site collection: the web application name, site URL, owner, quota
    ''' template name, storage figures in MB and read/write lock flags. It does nothing when
    ''' spWebApp is Nothing.
    ''' </summary>
    Private Sub SaveQuotasAndLocks(ByVal spWebApp As SPWebApplication, ByVal spSite As SPSite)

        On Error GoTo ErrHandler


        If Not spWebApp Is Nothing Then

            Dim isConnectingMsgDisplayed As Boolean

            Dim dataRow As DataRow
            Dim qtemplate As SPQuotaTemplate
            Dim qtemplates As SPQuotaTemplateCollection
            Dim qtemplateName As String
            Dim spSiteUsage As SPSite.UsageInfo
            Dim currentZone As SPUrlZone
            isConnectingMsgDisplayed = False

            ' The row is taken from _reportTable so it gets the table's columns; any column not
            ' assigned below stays DBNull.
            dataRow = _reportTable.NewRow()

            ' The central administration application is named through GetCentralAdminName2 from
            ' its response URI in the zone chosen by _siteUrl; every other application uses
            ' SPWebApplication.Name.
            If spWebApp.IsAdministrationWebApplication Then
                currentZone = CommonFunctions.FindUrlZone(_siteUrl)
                dataRow("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApp.GetResponseUri(currentZone).ToString)
            Else

                dataRow("Web Application") = spWebApp.Name

            End If
            dataRow("Site URL") = spSite.Url
            dataRow("Owner Login Name") = spSite.Owner.LoginName

            ' Quota Template information

            qtemplates = SPWebService.ContentService.QuotaTemplates
            ' Fallback label kept when no farm quota template has the site's QuotaID.
            qtemplateName = "Individual Quota"
            Dim enumQuota As IEnumerator
            enumQuota = qtemplates.GetEnumerator
            While enumQuota.MoveNext
                qtemplate = enumQuota.Current
                ' Matches on QuotaID and stops at the first match, so the first template in
                ' enumeration order wins if IDs repeat.
                If spSite.Quota.QuotaID = qtemplate.QuotaID Then
                    qtemplateName = qtemplate.Name
                    Exit While
                End If
            End While
            If TypeOf enumQuota Is IDisposable Then
                TryCast(enumQuota, IDisposable).Dispose()
            End If
            dataRow("Quota Template") = qtemplateName

            ' Bytes become MB rounded to two decimals through a format string and back to Double;
            ' for example 1,572,864 bytes / 1,048,576 = 1.5, formatted "1.50", stored as 1.5. The
            ' same conversion is used for usage and the warning level.
            dataRow("Storage Maximum Level (in MB)") = CDbl(Format(spSite.Quota.StorageMaximumLevel / (1024 * 1024), "#.00"))

            spSiteUsage = spSite.Usage
            dataRow("Current Storage Used (in MB)") = CDbl(Format(spSiteUsage.Storage / (1024 * 1024), "#.00"))

            dataRow("Storage Warning Level (in MB)") = CDbl(Format(spSite.Quota.StorageWarningLevel / (1024 * 1024), "#.00"))

            ' Properties Information

            dataRow("Read Locked") = spSite.ReadLocked
            dataRow("Write Locked") = spSite.WriteLocked

            ' Add, Update and Clear run in this order so the adapter sees exactly one new row and
            ' the table is empty for the next call.
            _reportTable.Rows.Add(dataRow)
            If dataRow Is Nothing = False Then
                dataRow = Nothing
            End If

            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            ' The flag is local and starts False, so the status message is sent once per call,
            ' after the row has been written.
            If Not isConnectingMsgDisplayed Then
                UpdateTaskExplorer("Retrieving " & _reportName & " information for '" & spWebApp.Name & "'", 0)
                isConnectingMsgDisplayed = True
            End If

        End If
        Exit Sub


ErrHandler:

        ' Logs the error with the site URL and resumes after the failing statement. A failed
        ' column assignment therefore leaves that column unset, while the row can still be added
        ' and written.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionQuotasAndLocksInfoIntoDB()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 spSite.Url)

        Resume Next

    End Sub

    ''' <summary>
    ''' Workflow template report: same traversal as the quota report, but each site collection goes
    ''' to SaveWorkflowTemplates. In single-application scope, cancelling exits the whole method.
    ''' </summary>
    Private Sub ExportWorkflowTemplates()

        On Error GoTo ErrHandler

        Dim siteCollection As SPSite
        Dim spSiteAdminCollection As SPSiteCollection
        ' Holds each root web in turn, not only central administration webs; it is reset to
        ' Nothing after every disposal.
        Dim spWebForCentralAdmin As SPWeb = Nothing

        UpdateTaskExplorer("Connecting to SharePoint...", 0)

        Dim spWebApplication As SPWebApplication
        Dim spWebApplicationsColl As SPWebApplicationCollection
        Dim currentZone As SPUrlZone
        spWebApplicationsColl = SPWebService.ContentService.WebApplications
        Dim enumSiteColl As IEnumerator

        'Check Whether All Web Applications is Selected 
        '1 for All Web Applications else specific Web Application
        If _reportScope = 1 Then

            Common.GUserPermissionError = False

            If Not spWebApplicationsColl Is Nothing Then

                Dim spWebApplicationEnum As IEnumerator(Of SPWebApplication)
                spWebApplicationEnum = spWebApplicationsColl.GetEnumerator
                While spWebApplicationEnum.MoveNext
                    spWebApplication = spWebApplicationEnum.Current()

                    If Not spWebApplication Is Nothing Then

                        If CheckReportCancel() Then
                            Exit Sub
                        End If

                        spSiteAdminCollection = spWebApplication.Sites

                        enumSiteColl = spSiteAdminCollection.GetEnumerator
                        While enumSiteColl.MoveNext()
                            siteCollection = enumSiteColl.Current

                            If CheckReportCancel() Then
                                Exit Sub
                            End If

                            ' The web is opened only for CheckWebPermissions and released before
                            ' SaveWorkflowTemplates, which opens its own web.
                            spWebForCentralAdmin = siteCollection.OpenWeb

                            CheckWebPermissions(spWebForCentralAdmin, spWebApplication, True)
                            spWebForCentralAdmin.Dispose()
                            spWebForCentralAdmin = Nothing
                            If Not siteCollection Is Nothing Then
                                SaveWorkflowTemplates(spWebApplication, siteCollection)
                                siteCollection.Dispose()
                            End If

                        End While
                        If TypeOf enumSiteColl Is IDisposable Then
                            TryCast(enumSiteColl, IDisposable).Dispose()
                        End If

                    End If
                End While
                If spWebApplicationEnum Is Nothing = False Then
                    spWebApplicationEnum.Dispose()
                End If
                spWebApplication = Nothing
                spSiteAdminCollection = Nothing
                siteCollection = Nothing

                ' To get site collection for central admin web application

                spWebApplication = SPAdministrationWebApplication.Local

                spSiteAdminCollection = spWebApplication.Sites
                Dim spSiteEnum As IEnumerator = spSiteAdminCollection.GetEnumerator()

                While spSiteEnum.MoveNext()
                    siteCollection = spSiteEnum.Current
                    If Not siteCollection Is Nothing Then

                        spWebForCentralAdmin = siteCollection.OpenWeb
                        CheckWebPermissions(spWebForCentralAdmin, spWebApplication, True)
                        spWebForCentralAdmin.Dispose()
                        spWebForCentralAdmin = Nothing
                        SaveWorkflowTemplates(spWebApplication, siteCollection)

                        siteCollection.Dispose()
                    End If
                End While
                If TypeOf spSiteEnum Is IDisposable Then
                    TryCast(spSiteEnum, IDisposable).Dispose()
                End If
                spWebApplication = Nothing
                spSiteAdminCollection = Nothing

                spWebApplicationsColl = Nothing

            End If
        Else

            Common.GUserPermissionError = False
            ' To get site collection for specific web application

            spWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))

            spSiteAdminCollection = spWebApplication.Sites
            enumSiteColl = spSiteAdminCollection.GetEnumerator

            While enumSiteColl.MoveNext()
                siteCollection = enumSiteColl.Current

                ' In this branch the cancel check comes before the permission check and returns at
                ' once, without disposing the current site.
                If CheckReportCancel() Then
                    Exit Sub
                End If

                spWebForCentralAdmin = siteCollection.OpenWeb

                CheckWebPermissions(spWebForCentralAdmin, spWebApplication, True)
                spWebForCentralAdmin.Dispose()
                spWebForCentralAdmin = Nothing
                SaveWorkflowTemplates(spWebApplication, siteCollection)

                siteCollection.Dispose()

            End While
            If TypeOf enumSiteColl Is IDisposable Then
                TryCast(enumSiteColl, IDisposable).Dispose()
            End If
            spWebApplication = Nothing
            spSiteAdminCollection = Nothing
        End If

        ' Each loop clears this variable after disposing its web, so this only releases a web that
        ' is still assigned when the method reaches this point.
        If Not spWebForCentralAdmin Is Nothing Then
            spWebForCentralAdmin.Close()
            spWebForCentralAdmin.Dispose()
            spWebForCentralAdmin = Nothing
        End If
        Exit Sub
ErrHandler:

        ' The log entry uses the response URI of the application being processed, in the zone
        ' found from _siteUrl, and Resume Next moves on to the next statement.
        currentZone = CommonFunctions.FindUrlZone(_siteUrl)

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionWorkflowTemplatesInformation()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 spWebApplication.GetResponseUri(currentZone).ToString())

        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row per workflow template available on the web opened from the site. Each row
    ''' holds the template's name, description, association count and running-workflow count for
    ''' that site collection.
    ''' </summary>
    Private Sub SaveWorkflowTemplates(ByVal spWebApp As SPWebApplication, ByVal spSite As SPSite)

        On Error GoTo ErrHandler

        If Not spWebApp Is Nothing Then

            Dim spWorkflowTemplates As SPWorkflowTemplateCollection
            Dim dataRow As DataRow
            Dim spTemplateWeb As SPWeb

            spTemplateWeb = spSite.OpenWeb
            spWorkflowTemplates = spTemplateWeb.WorkflowTemplates
            Dim isConnectingMsgDisplayed As Boolean
            isConnectingMsgDisplayed = False
            Dim currentZone As SPUrlZone
            Dim wfTemplateEnum As IEnumerator
            ' A site whose web lists no workflow templates adds no rows and sends no progress
            ' message.
            wfTemplateEnum = spWorkflowTemplates.GetEnumerator

            While wfTemplateEnum.MoveNext
                Dim wfTemplate As SPWorkflowTemplate = wfTemplateEnum.Current
                dataRow = _reportTable.NewRow()

                ' The zone lookup and central administration name are recomputed for every
                ' template, although they depend only on spWebApp and _siteUrl.
                If spWebApp.IsAdministrationWebApplication Then
                    currentZone = CommonFunctions.FindUrlZone(_siteUrl)
                    dataRow("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApp.GetResponseUri(currentZone).ToString)
                Else
                    dataRow("Web Application") = spWebApp.Name
                End If

                dataRow("Site URL") = spSite.Url
                dataRow("Workflow Template Name") = wfTemplate.Name.ToString
                dataRow("Description") = wfTemplate.Description.ToString

                ' Both counts come from the site's WorkflowManager, scoped to this template and
                ' this site collection.
                dataRow("Associations") = spSite.WorkflowManager.CountWorkflowAssociations(wfTemplate, spSite)
                dataRow("In Progress") = spSite.WorkflowManager.CountWorkflows(wfTemplate, spSite)

                _reportTable.Rows.Add(dataRow)
                If dataRow Is Nothing = False Then
                    dataRow = Nothing
                End If

                ' Each template row is written and cleared on its own, so a site with five
                ' templates makes five Update calls.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                ' Sent on the first template only, so each site collection produces at most one
                ' progress message, naming its web's title and the application.
                If Not isConnectingMsgDisplayed Then
                    UpdateTaskExplorer("Retrieving " & _reportName & " information for '" & spTemplateWeb.Title & "' in ' " & spWebApp.Name & "'", 0)
                    isConnectingMsgDisplayed = True
                End If
            End While
            If TypeOf wfTemplateEnum Is IDisposable Then
                TryCast(wfTemplateEnum, IDisposable).Dispose()
            End If
            spWorkflowTemplates = Nothing
            ' The web opened at the start is disposed here; the site itself stays open and its
            ' caller disposes it.
            If Not spTemplateWeb Is Nothing Then
                spTemplateWeb.Dispose()
            End If

        End If

        Exit Sub
ErrHandler:

        ' Logs the error with the site URL and resumes after the failing statement, so the
        ' remaining templates are still processed.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionWorkflowTemplatesInfoIntoDB()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 spSite.Url)

        Resume Next
    End Sub

    ''' <summary>
    ''' Use-confirmation report: one row for every content web application, then one for central
    ''' administration. _reportScope is ignored, and cancellation is checked only before each
    ''' content application.
    ''' </summary>
    Private Sub ExportUseConfirmation()

        On Error GoTo ErrHandler

        UpdateTaskExplorer("Connecting to SharePoint...", 0)

        Dim spWebApplication As SPWebApplication
        Dim spWebApplicationColl As SPWebApplicationCollection
        spWebApplicationColl = SPWebService.ContentService.WebApplications


        If Not spWebApplicationColl Is Nothing Then
            Dim spWebApplicationEnum As IEnumerator(Of SPWebApplication)
            spWebApplicationEnum = spWebApplicationColl.GetEnumerator
            While spWebApplicationEnum.MoveNext

                spWebApplication = spWebApplicationEnum.Current


                If CheckReportCancel() Then

                    Exit Sub

                End If

                ' To list Use Confirmation and Deletion Information

                SaveUseConfirmation(spWebApplication)

            End While

            If spWebApplicationEnum Is Nothing = False Then
                spWebApplicationEnum.Dispose()
            End If
            spWebApplication = Nothing
            ' Central administration is added after the loop, as in the other application-level
            ' reports.
            spWebApplication = SPAdministrationWebApplication.Local

            ' To list Use Confirmation and Deletion Information 

            SaveUseConfirmation(spWebApplication)

            spWebApplicationColl = Nothing

        End If

        Exit Sub
ErrHandler:

        ' Logs with the name of the current application and resumes with the next statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationUseConfirmationAndDeletionInformation()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 spWebApplication.Name)

        Resume Next


    End Sub

    ''' <summary>
    ''' Writes one row of an application's unused site collection settings: whether notifications
    ''' are sent, the notification period, whether automatic deletion is on, and how many notices
    ''' come before deletion.
    ''' </summary>
    Private Sub SaveUseConfirmation(ByVal spWebApp As SPWebApplication)

        On Error GoTo ErrHandler

        Dim isConnectingMsgDisplayed As Boolean = False

        If Not spWebApp Is Nothing Then

            Dim dataRow As DataRow
            dataRow = _reportTable.NewRow()
            Dim currentZone As SPUrlZone

            If spWebApp.IsAdministrationWebApplication Then
                currentZone = CommonFunctions.FindUrlZone(_siteUrl)
                dataRow("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApp.GetResponseUri(currentZone).ToString)
            Else
                dataRow("Web Application") = spWebApp.Name
            End If

            dataRow("Send Unused Site Collection E-Mail Notification") = spWebApp.SendUnusedSiteCollectionNotifications
            ' Only whole days of the TimeSpan are kept; a 90-day period stores 90, and a period of
            ' 36 hours would store 1.
            dataRow("Send Notifications After (in days)") = spWebApp.UnusedSiteNotificationPeriod.Days
            dataRow("Unconfirmed Site Collection Deletion Enabled") = spWebApp.AutomaticallyDeleteUnusedSiteCollections
            dataRow("Number of Notifications Before Deletion") = spWebApp.UnusedSiteNotificationsBeforeDeletion

            _reportTable.Rows.Add(dataRow)
            If dataRow Is Nothing = False Then
                dataRow = Nothing
            End If

            ' The row is written and cleared immediately, so the table is empty again for the next
            ' application.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If Not isConnectingMsgDisplayed Then
                UpdateTaskExplorer("Retrieving " & _reportName & " information for '" & spWebApp.Name & "'", 0)
                isConnectingMsgDisplayed = True
            End If

        End If
        Exit Sub

ErrHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB()",
                                        CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                        spWebApp.Name)

        Resume Next
    End Sub

    ''' <summary>
    ''' Self-service report: one row for every content web application, then one for central
    ''' administration, with a cancel check before each content application.
    ''' </summary>
    Private Sub ExportSelfServiceSettings()

        On Error GoTo ErrHandler

        UpdateTaskExplorer("Connecting to SharePoint...", 0)

        Dim spWebApp As SPWebApplication
        Dim spWebAppColl As SPWebApplicationCollection
        spWebAppColl = SPWebService.ContentService.WebApplications
        If Not spWebAppColl Is Nothing Then
            Dim spWebApplicationEnum As IEnumerator(Of SPWebApplication)
            spWebApplicationEnum = spWebAppColl.GetEnumerator
            While spWebApplicationEnum.MoveNext
                spWebApp = spWebApplicationEnum.Current

                ' To list Self-service Site Management Information
                If CheckReportCancel() Then
                    Exit Sub
                End If

                SaveSelfServiceSettings(spWebApp)
            End While
            If spWebApplicationEnum Is Nothing = False Then
                spWebApplicationEnum.Dispose()
            End If
            spWebApp = Nothing
            spWebApp = SPAdministrationWebApplication.Local

            ' To list Self-service Site Management Information
            SaveSelfServiceSettings(spWebApp)

            spWebAppColl = Nothing

        End If

        Exit Sub

ErrHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSelfServiceSiteManagementInformation()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 spWebApp.Name)
        ' Resumes after the failing statement, so a failure on one application does not stop the
        ' rest.
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row with an application's self-service site creation flag and whether a secondary
    ''' contact is required.
    ''' </summary>
    Private Sub SaveSelfServiceSettings(ByVal spWebApp As SPWebApplication)

        On Error GoTo ErrHandler

        If Not spWebApp Is Nothing Then

            Dim dataRow As DataRow
            Dim isConnectingMsgDisplayed As Boolean
            dataRow = _reportTable.NewRow()
            isConnectingMsgDisplayed = False
            Dim currentZone As SPUrlZone

            If spWebApp.IsAdministrationWebApplication Then
                currentZone = CommonFunctions.FindUrlZone(_siteUrl)
                dataRow("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApp.GetResponseUri(currentZone).ToString)
            Else
                dataRow("Web Application") = spWebApp.Name
            End If
            dataRow("Self Service Site Creation Enabled") = spWebApp.SelfServiceSiteCreationEnabled
            dataRow("Require Secondary Contact") = spWebApp.RequireContactForSelfServiceSiteCreation

            _reportTable.Rows.Add(dataRow)
            If dataRow Is Nothing = False Then
                dataRow = Nothing
            End If

            ' One Update per application; the cleared table is reused by the next call.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If Not isConnectingMsgDisplayed Then
                UpdateTaskExplorer("Retrieving " & _reportName & " information for '" & spWebApp.Name & "'", 0)
                isConnectingMsgDisplayed = True
            End If
        End If
        Exit Sub
ErrHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSelfServiceSiteManagementInfoIntoDB()",
                    CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                    spWebApp.Name)
        Resume Next


    End Sub

    ''' <summary>
    ''' General-settings report: the SharePoint install path is read once and passed to each
    ''' SaveGeneralSettings call, where it is used for time zone names.
    ''' </summary>
    Private Sub ExportGeneralSettings()

        On Error GoTo ErrHandler

        UpdateTaskExplorer("Connecting to SharePoint...", 0)

        Dim sharePointPath As String
        Dim spWebApplication As SPWebApplication
        Dim spWebApplicationColl As SPWebApplicationCollection
        spWebApplicationColl = SPWebService.ContentService.WebApplications
        ' A failure here is logged and skipped by Resume Next, leaving sharePointPath unset for
        ' every call below.
        sharePointPath = GetSharePointInstallPath2()
        If Not spWebApplicationColl Is Nothing Then
            Dim spWebApplicationEnum As IEnumerator(Of SPWebApplication)
            spWebApplicationEnum = spWebApplicationColl.GetEnumerator
            While spWebApplicationEnum.MoveNext
                spWebApplication = spWebApplicationEnum.Current

                If CheckReportCancel() Then
                    Exit Sub
                End If

                SaveGeneralSettings(spWebApplication, sharePointPath)

            End While
            If spWebApplicationEnum Is Nothing = False Then
                spWebApplicationEnum.Dispose()
            End If
            spWebApplication = Nothing
            spWebApplication = SPAdministrationWebApplication.Local

            SaveGeneralSettings(spWebApplication, sharePointPath)

            spWebApplicationColl = Nothing

        End If

        Exit Sub

ErrHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationGeneralSettingsInformation()",
                                                 CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                                                 spWebApplication.Name)

        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one wide row of an application's general settings: time zone, default quota template,
    ''' presence, upload limit, alerts, RSS and blog API, security validation, credentials by
    ''' e-mail, event handlers, change log and recycle bin.
    ''' </summary>
    Private Sub SaveGeneralSettings(ByVal spWebApp As SPWebApplication, ByVal sharePointPath As String)

        On Error GoTo ErrHandler

        Dim isConnectingMsgDisplayed As Boolean = False

        ' To list General Settings Information
        If Not spWebApp Is Nothing Then
            Dim dataRow As DataRow
            dataRow = _reportTable.NewRow()
            Dim currentZone As SPUrlZone

            ' To Get Web Application Name
            If spWebApp.IsAdministrationWebApplication Then
                currentZone = CommonFunctions.FindUrlZone(_siteUrl)
                dataRow("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApp.GetResponseUri(currentZone).ToString)
            Else
                dataRow("Web Application") = spWebApp.Name
            End If
            ' When DefaultTimeZone is -1 the time zone column is left DBNull; other values are
            ' cast to Short and resolved through GetTimeZoneName, using the install path and the
            ' application.
            If spWebApp.DefaultTimeZone <> -1 Then
                dataRow("Default Time Zone") = GetTimeZoneName(CShort(spWebApp.DefaultTimeZone), sharePointPath, spWebApp)
            End If
            dataRow("Default Quota Template") = spWebApp.DefaultQuotaTemplate
            dataRow("Presence Enabled") = spWebApp.PresenceEnabled
            dataRow("Maximum Upload Size (in MB)") = spWebApp.MaximumFileSize
            dataRow("Alerts Enabled") = spWebApp.AlertsEnabled
            dataRow("Alerts Limited") = spWebApp.AlertsLimited
            ' Dependent columns are filled only when their switch is on, so for example Maximum
            ' Alerts stays DBNull when alerts are not limited.
            If spWebApp.AlertsLimited Then
                dataRow("Maximum Alerts") = spWebApp.AlertsMaximum
            End If

            dataRow("RSS Feeds Enabled") = spWebApp.SyndicationEnabled
            dataRow("Blog API Enabled") = spWebApp.MetaWeblogEnabled
            dataRow("Blog API Authentication Enabled") = spWebApp.MetaWeblogAuthenticationEnabled
            ' To get Security Validation information 
            dataRow("Security Validation Enabled") = spWebApp.FormDigestSettings.Enabled
            dataRow("Security Validation Expires") = spWebApp.FormDigestSettings.Expires
            If spWebApp.FormDigestSettings.Expires Then
                ' The timeout is stored as whole minutes; a 2700-second timeout gives TotalMinutes
                ' 45 and stores 45, and CInt rounds any fraction.
                dataRow("Security Validation Timeout (in mins)") = CInt(spWebApp.FormDigestSettings.Timeout.TotalMinutes)
            End If

            ' To get Send Login Credentials By E-mail information

            dataRow("Send Login Credentials By E-Mail") = spWebApp.SendLoginCredentialsByEmail

            ' To get Log Information

            dataRow("Event Handlers Enabled") = spWebApp.EventHandlersEnabled

            dataRow("Delete Log Entries") = spWebApp.ChangeLogExpirationEnabled

            If spWebApp.ChangeLogExpirationEnabled Then
                ' Only the Days part of the retention TimeSpan is stored, and only when change log
                ' expiration is enabled.
                dataRow("Log Retention Period (in days)") = spWebApp.ChangeLogRetentionPeriod.Days
            End If

            ' To get Recycle bin information


            dataRow("Recycle Bin Enabled") = spWebApp.RecycleBinEnabled
            dataRow("Recycle Bin Cleanup Enabled") = spWebApp.RecycleBinCleanupEnabled
            ' Retention period and second-stage quota are filled only when recycle bin cleanup is
            ' enabled; otherwise both stay DBNull.
            If spWebApp.RecycleBinCleanupEnabled Then
                dataRow("Recycle Bin Retention Period (in days)") = spWebApp.RecycleBinRetentionPeriod
                dataRow("Second Stage Recycle Bin Quota (in percentage)") = spWebApp.SecondStageRecycleBinQuota
            End If
            _reportTable.Rows.Add(dataRow)
            If dataRow Is Nothing = False Then
                dataRow = Nothing
            End If

            ' The wide row is written in a single Update and the table is then emptied for the
            ' next application.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If Not isConnectingMsgDisplayed Then
                UpdateTaskExplorer("Retrieving " & _reportName & " information for '" & spWebApp.Name & "'", 0)
                isConnectingMsgDisplayed = True
            End If

        End If
        Exit Sub

ErrHandler:
        ' Logs with the application name and resumes after the failing statement, so one
        ' unreadable property leaves only its column unset.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationGeneralSettingsInfoIntoDB()",
                    CInt(Err.Number) & vbTab & Err.Description & vbTab & _
                    spWebApp.Name)

        Resume Next

    End Sub

End Class
