' Builds SharePoint report rows for alerts, list templates and site templates, and gathers the web
' URLs for a page hits report. The alert and page hit entry points walk every site collection of
' the web application at _targetUrl in scope 1, and otherwise open only the target site's web;
' list templates always walk the whole web application. The WriteXToDb methods fill _reportTable
' one row at a time, push each row through _reportAdapter.Update and clear the table, and the
' alert and list template writers then recurse in scopes 1 and 2 into the subwebs the current user
' can see. Before each web is handled, a True result from CheckLoggedInUserhasPermissiononWeb ends
' the walk, and CheckSitePermissions is then called on that web. Errors are logged through
' ErrorLog; in the On Error routines, execution then resumes at the next statement.
Imports STSLogParser
Imports Pelvera.Office.Application
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.SharePoint.Security
Imports Microsoft.SharePoint.Administration
Imports System.Web
Imports Microsoft.SharePoint.Taxonomy
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Common
Partial Public Class SiteReportGenerator
    Implements IPermissionReporter
#Region "Alerts Information"
    ''' <summary>
    ''' Entry point for the alerts report. In scope 1 only root webs reach WriteSiteAlertsToDb,
    ''' because that method recurses into subwebs. In other scopes the web opened from _targetUrl is
    ''' written, and its subwebs are included only in scope 2.
    ''' </summary>
    Private Sub GetSiteAlertsInformation()
        ' Because the handler ends in Resume Next, a failing statement is logged and skipped, so
        ' one bad web or alert does not stop the report.
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Retrieving details for '" & _targetUrl & "'", 0)
        Dim web As SPWeb = Nothing
        Dim targetSite As SPSite = Nothing

        If _reportScope = 1 Then
            Dim webApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not webApp Is Nothing Then
                Dim site As SPSite
                Dim allSites As SPSiteCollection
                Dim allWebs As SPWebCollection
                allSites = webApp.Sites
                For Each site In allSites
                    allWebs = site.AllWebs
                    For Each web In allWebs
                        ' A True result stops the whole report. The current web and site are
                        ' disposed here because Exit Sub skips the cleanup at the end.
                        If Me.CheckLoggedInUserhasPermissiononWeb() Then
                            web.Dispose()
                            site.Dispose()
                            Exit Sub
                        End If
                        CheckSitePermissions(web)
                        ' The root web's alerts walk the subwebs, so the other webs are not written here.
                        If web.IsRootWeb Then Me.WriteSiteAlertsToDb(web)
                        Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                        web.Dispose()
                    Next
                    allWebs = Nothing
                    site.Dispose()
                Next
                allSites = Nothing
                webApp = Nothing
            End If
        Else
            ' Any scope other than 1 reads only the site at _targetUrl, and OpenWeb returns the
            ' web that this URL points to.
            targetSite = New SPSite(_targetUrl)
            web = targetSite.OpenWeb()
            CheckSitePermissions(web)
            ' Scope 3 skips this status message, but the first alert of the web still raises one
            ' inside WriteSiteAlertsToDb.
            If _reportScope <> 3 Then
                ' The status shows the web title, or the URL when the title is empty.
                Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
            End If
            Me.WriteSiteAlertsToDb(web)
        End If
        ' Both paths reach this cleanup, including after an error, because the handler resumes at
        ' the next statement.
        If Not web Is Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        If Not targetSite Is Nothing Then
            targetSite.Dispose()
            targetSite = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAlertsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(web Is Nothing, _targetUrl, web.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one report row per alert on web, then in scopes 1 and 2 calls itself for each visible
    ''' subweb, so a root web covers its whole tree. Nothing is written when web is Nothing or when
    ''' IsValidUrl rejects its URL under the _includeHidden setting.
    ''' </summary>
    Private Sub WriteSiteAlertsToDb(ByVal web As SPWeb)
        On Error GoTo ErrorHandler
        If Not web Is Nothing Then
            If CommonFunctions2.IsValidUrl(web.Url, Me._includeHidden, False, Nothing) Then
                Dim alert As SPAlert
                Dim strOwner As String = ""
                Dim strListName As String = ""
                Dim strItemName As String = ""
                Dim objAlerts As SPAlertCollection = web.Alerts
                Dim blFlag As Boolean = False
                For Each alert In objAlerts
                    Dim dr As DataRow = _reportTable.NewRow()
                    dr("Web URL") = web.Url
                    dr("Web Title") = web.Title
                    dr("Alert Title") = alert.Title
                    dr("Alert Type") = alert.EventType.ToString()
                    dr("Alert Frequency") = alert.AlertFrequency.ToString()
                    ' Weekly alerts fill both the day and the time, and daily alerts fill only the
                    ' time. Any other frequency, such as immediate, leaves both columns empty.
                    If alert.AlertFrequency = SPAlertFrequency.Weekly Then
                        dr("Alert Day") = alert.AlertTime.DayOfWeek.ToString()
                        dr("Alert Time") = alert.AlertTime.ToShortTimeString()
                    ElseIf alert.AlertFrequency = SPAlertFrequency.Daily Then
                        dr("Alert Time") = alert.AlertTime.ToShortTimeString()
                    End If
                    ' strOwner is set again for every alert, so an alert with no user never
                    ' inherits the previous owner.
                    If Not IsNothing(alert.User) Then strOwner = alert.User.ToString() Else strOwner = ""
                    dr("Owner") = strOwner
                    ' Alert types other than List, Item and Custom leave Set for empty.
                    If alert.AlertType = SPAlertType.List Then
                        dr("Set for") = "SharePoint List or Document Library"
                    ElseIf alert.AlertType = SPAlertType.Item Then
                        dr("Set for") = "SharePoint List Item"
                    ElseIf alert.AlertType = SPAlertType.Custom Then
                        dr("Set for") = "Custom object"
                    End If
                    ' Only item alerts read alert.Item; every other type stores an empty item
                    ' name.
                    If alert.AlertType = SPAlertType.Item Then
                        strItemName = alert.Item.Name
                        dr("Item Name") = strItemName
                    Else
                        strItemName = ""
                        dr("Item Name") = strItemName
                    End If
                    ' If reading alert.List fails, each of the three list lines is skipped by
                    ' Resume Next, and the list columns stay empty.
                    dr("List URL") = alert.List.RootFolder.ServerRelativeUrl
                    strListName = alert.List.Title
                    dr("List Name") = strListName
                    Dim alertProperties As SPPropertyBag = alert.Properties
                    Dim intScope As Integer = -1
                    ' Maps the alert's filter index to its text. Values outside 0 to 3 leave the
                    ' filter column empty, and a non-numeric value fails into the handler with the
                    ' same result. A missing filterindex converts to 0, "Anything changes".
                    intScope = CInt(alertProperties("filterindex"))
                    If intScope = 0 Then
                        dr("Alert Filter") = "Anything changes"
                    ElseIf intScope = 1 Then
                        dr("Alert Filter") = "Someone else changes a document"
                    ElseIf intScope = 2 Then
                        dr("Alert Filter") = "Someone else changes a document created by me"
                    ElseIf intScope = 3 Then
                        dr("Alert Filter") = "Someone else changes a document last modified by me"
                    End If
                    dr("Delivery Method(s)") = alert.DeliveryChannels.ToString()
                    ' This line reads User directly. For an alert with no user it raises an error,
                    ' the handler skips it, and Email Recipient stays empty.
                    dr("Email Recipient") = alert.User.Email
                    dr("Alert Status") = alert.Status.ToString()
                    _reportTable.Rows.Add(dr)
                    dr = Nothing
                    ' The row is saved and the table is cleared before the next alert.
                    ' _reportTable therefore never holds more than one row, and rows written
                    ' earlier are already stored if a later alert fails.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' blFlag limits the status update to once per web, at its first alert.
                    If blFlag = False Then
                        UpdateStatus("Retrieving " & _reportName & " information for '" & alert.Title & "' in '" & web.Url & "'", 0)
                        blFlag = True
                    End If
                Next
                objAlerts = Nothing
                ' Scope 3 stops at this web. Scopes 1 and 2 descend through
                ' GetSubwebsForCurrentUser, which lists only the subwebs visible to the running
                ' account.
                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim allWebs As SPWebCollection = web.GetSubwebsForCurrentUser
                    For Each SPSearchWeb As SPWeb In allWebs
                        ' Exit Sub leaves only this level of the recursion. The caller's loop
                        ' makes the same check before its next subweb.
                        If Me.CheckLoggedInUserhasPermissiononWeb() Then
                            Exit Sub
                        End If
                        CheckSitePermissions(SPSearchWeb)
                        Me.WriteSiteAlertsToDb(SPSearchWeb)
                        ' Each subweb is disposed only after its whole subtree has been written.
                        SPSearchWeb.Dispose()
                    Next
                    allWebs = Nothing
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteAlertsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
#End Region
#Region "List Template Information"
    ''' <summary>
    ''' Entry point for the list templates report. It always walks every web of the web application
    ''' at _targetUrl, whatever the scope. In scope 3 each web is written with no recursion. In any
    ''' other scope only root webs are passed, and in scopes 1 and 2 WriteListTemplatesToDb reaches
    ''' their subwebs.
    ''' </summary>
    Private Sub RetrieveListTemplates()
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Retrieving details for '" & _targetUrl & "'", 0)
        Dim web As SPWeb
        Dim site As SPSite
        Dim allSites As SPSiteCollection
        Dim allWebs As SPWebCollection
        Dim Webapp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
        If Not Webapp Is Nothing Then
            allSites = Webapp.Sites
            For Each site In allSites
                allWebs = site.AllWebs
                ' Each web is disposed as soon as it is done.
                For Each web In allWebs
                    ' On a True result the current web and site are disposed before returning,
                    ' because the loop's own disposal is skipped.
                    If Me.CheckLoggedInUserhasPermissiononWeb() Then
                        web.Dispose()
                        site.Dispose()
                        Exit Sub
                    End If
                    CheckSitePermissions(web)
                    Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                    ' In scopes 1 and 2 the root web's rows walk the subwebs, so the other webs are not written here.
                    If _reportScope = 3 Or web.IsRootWeb Then Me.WriteListTemplatesToDb(web)
                    web.Dispose()
                Next
                site.Dispose()
                allWebs = Nothing
            Next
            allSites = Nothing
            Webapp = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListTemplatesInformation()", Err.Number & vbTab & Err.Description & vbTab & If(web Is Nothing, _targetUrl, web.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per list template of web, saving and clearing each row at once, then recurses
    ''' into visible subwebs in scopes 1 and 2. Unlike WriteSiteAlertsToDb, it applies no IsValidUrl
    ''' filter before reading web.ListTemplates.
    ''' </summary>
    Private Sub WriteListTemplatesToDb(ByVal web As SPWeb)
        On Error GoTo ErrorHandler
        Dim flag As Boolean
        Dim collTemplates As SPListTemplateCollection = web.ListTemplates
        flag = False
        For Each template As SPListTemplate In collTemplates
            Dim dr As DataRow = _reportTable.NewRow()
            dr("Web URL") = web.Url
            dr("Web Title") = web.Title
            dr("List Template") = template.Name
            dr("Internal Name") = template.InternalName
            dr("Description") = template.Description
            dr("Document Template") = template.DocumentTemplate
            dr("Type") = template.Type.ToString()
            dr("Base Type") = template.BaseType.ToString()
            dr("Category Type") = template.CategoryType.ToString()
            dr("On Quick Launch") = template.OnQuickLaunch
            dr("Is Custom Template") = template.IsCustomTemplate
            _reportTable.Rows.Add(dr)
            dr = Nothing
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            ' flag limits the status update to once per web, at its first template.
            If flag = False Then
                Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                flag = True
            End If
        Next
        collTemplates = Nothing
        If _reportScope = 2 Or _reportScope = 1 Then
            Dim allWebs As SPWebCollection = web.GetSubwebsForCurrentUser
            For Each SPSearchWeb As SPWeb In allWebs
                ' Returning here ends only this level; each parent loop checks again before its
                ' next subweb.
                If Me.CheckLoggedInUserhasPermissiononWeb() Then
                    Exit Sub
                End If
                CheckSitePermissions(SPSearchWeb)
                Me.WriteListTemplatesToDb(SPSearchWeb)
                SPSearchWeb.Dispose()
            Next
            allWebs = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListTemplatesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
#End Region
#Region "Site Templates Information"
    ''' <summary>
    ''' Writes one row per non-hidden web template that web offers for locale 1033, saving each row
    ''' as soon as it is added. It never recurses into subwebs, whatever the scope.
    ''' </summary>
    Private Sub WriteSiteTemplatesToDb(ByVal web As SPWeb)
        On Error GoTo ErrorHandler
        Dim flag As Boolean = False
        Dim WebTemplates As SPWebTemplateCollection = web.GetAvailableWebTemplates(1033UI)
        For Each template As SPWebTemplate In WebTemplates
            ' A row is created for every template, but hidden ones are never added to the table,
            ' so they leave no trace in the output.
            Dim dr As DataRow = _reportTable.NewRow()
            If template.IsHidden = False Then
                dr("Web URL") = web.Url
                dr("Web Title") = web.Title
                dr("Description") = template.Description
                ' An empty DisplayCategory is reported as Custom.
                dr("Category") = IIf(template.DisplayCategory <> "", template.DisplayCategory, "Custom")
                dr("Template Title") = template.Title
                dr("ID") = template.ID
                dr("Template Name") = template.Name
                _reportTable.Rows.Add(dr)
                dr = Nothing
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If flag = False Then
                    Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                    flag = True
                End If
            End If
        Next
        WebTemplates = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteTemplatesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
#End Region
#Region "Page Hits Information"
    ''' <summary>
    ''' Entry point for the page hits report, with the same shape as GetSiteAlertsInformation. In
    ''' scope 1 only the root web of each site collection goes to WritePageHitsInfo. Otherwise the
    ''' web at _targetUrl does, and scope 3 skips the status message.
    ''' </summary>
    Private Sub RetrievePageHits()
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Retrieving details for '" & _targetUrl & "'", 0)
        Dim web As SPWeb = Nothing
        Dim Webapp As SPWebApplication
        Dim targetSite As SPSite = Nothing
        If _reportScope = 1 Then
            Webapp = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not Webapp Is Nothing Then
                Dim sites As SPSiteCollection = Webapp.Sites
                For Each site As SPSite In sites
                    Dim allWebs As SPWebCollection = site.AllWebs
                    For Each web In allWebs
                        ' A True result ends the report at once, from inside both loops.
                        If Me.CheckLoggedInUserhasPermissiononWeb() Then
                            Exit Sub
                        End If
                        CheckSitePermissions(web)
                        Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                        ' Writing the root web covers its subwebs too, so the other webs are not written here.
                        If web.IsRootWeb Then Me.WritePageHitsInfo(web)
                        web.Dispose()
                    Next
                    allWebs = Nothing
                    site.Dispose()
                Next
                sites = Nothing
                Webapp = Nothing
            End If
        Else
            targetSite = New SPSite(_targetUrl)
            web = targetSite.OpenWeb()
            CheckSitePermissions(web)
            If _reportScope <> 3 Then
                Me.UpdateStatus("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
            End If
            ' In scopes other than 1, only this single web is handed on, and WritePageHitsInfo
            ' decides what lies below it.
            Me.WritePageHitsInfo(web)
        End If
        If Not web Is Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        If Not targetSite Is Nothing Then
            targetSite.Dispose()
            targetSite = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPageHitsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(web Is Nothing, _targetUrl, web.Url))
        Resume Next
    End Sub
    'Collect The Url For Page Hits Report Based on Chosen Scope and Subwebs If Scope = 2
    Public Sub CollectHitDetails(ByVal web As SPWeb)
        ' Rebuilds ListOfUrlToCalculateData from scratch on every call. Scope 3 yields only
        ' web.Url. Scope 2 yields web.Url followed by its visible subwebs in depth-first order.
        ' Scope 1 yields the single entry All in place of any URLs, and any other scope leaves the
        ' list empty.
        Try
            ListOfUrlToCalculateData.Clear()
            If _reportScope = 3 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message & vbTab & "Scope 3")
                End Try
            ElseIf _reportScope = 2 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                    ' The parent URL is added before the recursion, so the list always starts with
                    ' the web itself.
                    Me.CollectSubWebsToList(web)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message & vbTab & "Scope 2")
                End Try
            ElseIf _reportScope = 1 Then
                Try
                    ' For scope 1 the list holds exactly one item however many webs exist, so
                    ' nothing here walks the web application.
                    ListOfUrlToCalculateData.Add("All")
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, "Scope 1")
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, web.Url)
        End Try
    End Sub
    ' Recursively call the Each subWeb
    Private Sub CollectSubWebsToList(ByVal SearchWeb As SPWeb)
        ' Appends, depth first, the URLs of the subwebs below SearchWeb that the current user can
        ' see, adding each URL before its own subwebs. For a web A whose subwebs are B, holding C,
        ' and D, the list gains B, C, D in that order. SearchWeb's own URL is never added here.
        Dim strWebURL As String = String.Empty
        Try
            ' The URL is copied first so that the outer handler can still log it if
            ' GetSubwebsForCurrentUser fails.
            strWebURL = SearchWeb.Url
            Dim allWebs As SPWebCollection = SearchWeb.GetSubwebsForCurrentUser()
            For Each SPSearchWeb As SPWeb In allWebs
                ' A True result ends only this level's loop; each parent loop checks again before
                ' its next subweb.
                If Me.CheckLoggedInUserhasPermissiononWeb() Then Exit For
                ' A failure on one subweb is logged and the loop moves on to the next, while
                ' Finally disposes the subweb either way.
                Try
                    ListOfUrlToCalculateData.Add(SPSearchWeb.Url)
                    Me.CollectSubWebsToList(SPSearchWeb)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", "Enumerating each subwebs", ex.Message)
                Finally
                    If Not SPSearchWeb Is Nothing Then
                        SPSearchWeb.Dispose()
                        SPSearchWeb = Nothing
                    End If
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", ex.Message, strWebURL)
        End Try
    End Sub
#End Region

End Class
