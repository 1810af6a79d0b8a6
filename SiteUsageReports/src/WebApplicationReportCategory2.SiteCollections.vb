' Collects SharePoint farm settings for a report and writes them into the shared _reportTable one
' DataRow at a time. Each row is sent to the database with _reportAdapter.Update, and the table is
' then emptied so the next update carries only the next row. CollectWebApplicationSites and
' CollectSiteCollectionAdministrators walk the farm in one of two ways. When _scopeMode is 1 they
' visit every content web application followed by Central Administration; otherwise they visit
' only the web application found at _targetUrl. For each site collection they call
' CheckWebPermissions on its root web, then hand it to WriteSiteCollectionSummary or
' WriteSiteCollectionAdministrators, while WriteWebApplicationSummary writes a single row for one
' web application. Every method uses On Error GoTo with Resume Next, so a failing statement is
' logged through ErrorLog.ActiveErrorLogWriter and execution carries on at the following
' statement.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter


#Region "Variables"

    'Ado.net implementation
#End Region

#Region "Web Application Detail - SharePoint 2007"
    ''' <summary>
    ''' Builds one summary row for a web application and sends it to the database immediately.
    ''' Nothing is written when the argument is Nothing. Because of Resume Next, a property that
    ''' throws leaves only its own column unset, and the row is still added and updated.
    ''' </summary>
    Private Sub WriteWebApplicationSummary(ByVal objWebApplications As SPWebApplication)
        On Error GoTo ErrMsg
        Dim statusShown As Boolean = False
        If Not objWebApplications Is Nothing Then
            'Ado.net implementation
            Dim drSummary As DataRow
            ' Every column name used below must exist in _reportTable's schema. An unknown name
            ' raises an error that the handler logs before moving on to the next assignment.
            drSummary = _reportTable.NewRow()
            If objWebApplications.IsAdministrationWebApplication = True Then
                Dim uzZone As SPUrlZone
                ' Central Administration is named from its response URI in the zone that matches
                ' _targetUrl, not from its Name property.
                uzZone = CommonFunctions.FindUrlZone(_targetUrl)
                drSummary("Web Application") = CommonFunctions2.GetCentralAdminName2(objWebApplications.GetResponseUri(uzZone).ToString)
            Else
                drSummary("Web Application") = objWebApplications.Name
            End If
            drSummary("Version") = objWebApplications.Version
            ' Zones are tested in a fixed order: Default, Custom, Extranet, Internet, Intranet.
            ' Only the first zone present in IisSettings fills the zone, authentication and
            ' address columns. If none is present, those columns stay unset.
            If objWebApplications.IisSettings.ContainsKey(SPUrlZone.Default) = True Then
                drSummary("Zone") = "Default"
                drSummary("Allow Anonymous") = objWebApplications.IisSettings(SPUrlZone.Default).AllowAnonymous
                drSummary("Authentication Mode") = objWebApplications.IisSettings(SPUrlZone.Default).AuthenticationMode.ToString
                ' The provider column holds only two values: NTLM when Kerberos is disabled for
                ' the zone, and Kerberos in every other case.
                If objWebApplications.IisSettings(SPUrlZone.Default).DisableKerberos = True Then
                    drSummary("Authentication Provider") = "NTLM"
                Else
                    drSummary("Authentication Provider") = "Kerberos"
                End If
                drSummary("Host Name") = objWebApplications.GetResponseUri(SPUrlZone.Default).Host
                drSummary("Port Number") = objWebApplications.GetResponseUri(SPUrlZone.Default).Port
                drSummary("Use Secure Sockets Layer") = objWebApplications.GetResponseUri(SPUrlZone.Default).AbsoluteUri.ToLower.StartsWith("https://")
            ElseIf objWebApplications.IisSettings.ContainsKey(SPUrlZone.Custom) = True Then
                drSummary("Zone") = "Custom"
                drSummary("Allow Anonymous") = objWebApplications.IisSettings(SPUrlZone.Custom).AllowAnonymous
                drSummary("Authentication Mode") = objWebApplications.IisSettings(SPUrlZone.Custom).AuthenticationMode.ToString
                If objWebApplications.IisSettings(SPUrlZone.Custom).DisableKerberos = True Then
                    drSummary("Authentication Provider") = "NTLM"
                Else
                    drSummary("Authentication Provider") = "Kerberos"
                End If
                drSummary("Host Name") = objWebApplications.GetResponseUri(SPUrlZone.Custom).Host
                drSummary("Port Number") = objWebApplications.GetResponseUri(SPUrlZone.Custom).Port
                drSummary("Use Secure Sockets Layer") = objWebApplications.GetResponseUri(SPUrlZone.Custom).AbsoluteUri.ToLower.StartsWith("https://")
            ElseIf objWebApplications.IisSettings.ContainsKey(SPUrlZone.Extranet) = True Then
                drSummary("Zone") = "Extranet"
                drSummary("Allow Anonymous") = objWebApplications.IisSettings(SPUrlZone.Extranet).AllowAnonymous
                drSummary("Authentication Mode") = objWebApplications.IisSettings(SPUrlZone.Extranet).AuthenticationMode.ToString
                If objWebApplications.IisSettings(SPUrlZone.Extranet).DisableKerberos = True Then
                    drSummary("Authentication Provider") = "NTLM"
                Else
                    drSummary("Authentication Provider") = "Kerberos"
                End If
                drSummary("Host Name") = objWebApplications.GetResponseUri(SPUrlZone.Extranet).Host
                drSummary("Port Number") = objWebApplications.GetResponseUri(SPUrlZone.Extranet).Port
                drSummary("Use Secure Sockets Layer") = objWebApplications.GetResponseUri(SPUrlZone.Extranet).AbsoluteUri.ToLower.StartsWith("https://")
            ElseIf objWebApplications.IisSettings.ContainsKey(SPUrlZone.Internet) = True Then
                drSummary("Zone") = "Internet"
                drSummary("Allow Anonymous") = objWebApplications.IisSettings(SPUrlZone.Internet).AllowAnonymous
                drSummary("Authentication Mode") = objWebApplications.IisSettings(SPUrlZone.Internet).AuthenticationMode.ToString
                If objWebApplications.IisSettings(SPUrlZone.Internet).DisableKerberos = True Then
                    drSummary("Authentication Provider") = "NTLM"
                Else
                    drSummary("Authentication Provider") = "Kerberos"
                End If
                drSummary("Host Name") = objWebApplications.GetResponseUri(SPUrlZone.Internet).Host
                drSummary("Port Number") = objWebApplications.GetResponseUri(SPUrlZone.Internet).Port
                drSummary("Use Secure Sockets Layer") = objWebApplications.GetResponseUri(SPUrlZone.Internet).AbsoluteUri.ToLower.StartsWith("https://")
            ElseIf objWebApplications.IisSettings.ContainsKey(SPUrlZone.Intranet) = True Then
                drSummary("Zone") = "Intranet"
                drSummary("Allow Anonymous") = objWebApplications.IisSettings(SPUrlZone.Intranet).AllowAnonymous
                drSummary("Authentication Mode") = objWebApplications.IisSettings(SPUrlZone.Intranet).AuthenticationMode.ToString
                If objWebApplications.IisSettings(SPUrlZone.Intranet).DisableKerberos = True Then
                    drSummary("Authentication Provider") = "NTLM"
                Else
                    drSummary("Authentication Provider") = "Kerberos"
                End If
                drSummary("Host Name") = objWebApplications.GetResponseUri(SPUrlZone.Intranet).Host
                drSummary("Port Number") = objWebApplications.GetResponseUri(SPUrlZone.Intranet).Port
                drSummary("Use Secure Sockets Layer") = objWebApplications.GetResponseUri(SPUrlZone.Intranet).AbsoluteUri.ToLower.StartsWith("https://")
            End If
            drSummary("Application Pool Name") = objWebApplications.ApplicationPool.Name
            drSummary("Application Pool Status") = objWebApplications.ApplicationPool.Status.ToString
            drSummary("Identity Type") = objWebApplications.ApplicationPool.CurrentIdentityType.ToString
            drSummary("User Name") = objWebApplications.ApplicationPool.Username
            drSummary("Number of Content Databases") = objWebApplications.ContentDatabases.Count
            ' Builds a comma-separated list of database names. For databases A and B the loop
            ' produces "A, B, ", and the two-character trim below turns that into "A, B". An empty
            ' collection leaves the string empty, so the trim is skipped.
            Dim strContentDatabases As String = ""
            Dim oContentDatabases As SPContentDatabase
            Dim oContentdatabasecollection As SPContentDatabaseCollection = objWebApplications.ContentDatabases
            For Each oContentDatabases In oContentdatabasecollection
                strContentDatabases = strContentDatabases & oContentDatabases.Name & ", "
            Next
            If strContentDatabases <> "" Then
                If strContentDatabases.EndsWith(", ") = True Then
                    strContentDatabases = Mid(strContentDatabases, 1, Len(strContentDatabases) - 2)
                End If
            End If
            drSummary("Content Databases") = strContentDatabases

            _reportTable.Rows.Add(drSummary)

            ' Update sends the single added row. Rows.Clear then drops it from the local table, so
            ' it is not sent again by the next writer's Update.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            ' statusShown is local and starts False, so this message is sent on every call.
            If statusShown = False Then
                ReportProgress("Retrieving " & ReportName & " information for '" & objWebApplications.Name & "'", 0)
                statusShown = True
            End If
            If Not drSummary Is Nothing Then
                drSummary = Nothing
            End If
        End If
        Exit Sub
' The log line is tab-separated and holds a fixed class and method label, the error number, the
' description and the web application name. Resume Next then returns to the statement after the
' one that failed.
ErrMsg:
        Dim oErrors As IErrorLogWriter
        oErrors = ErrorLog.ActiveErrorLogWriter
        oErrors.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSummaryInformation()", Err.Number & vbTab & CStr(Err.Description) & vbTab & objWebApplications.Name)
        Resume Next
    End Sub
    ''' <summary>
    ''' Function to Get Site Collection Summary Information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CollectWebApplicationSites()
        ' Produces one summary row per site collection. Each site collection's root web is opened
        ' and disposed just for the permission check, and WriteSiteCollectionSummary then opens
        ' its own copy. The permission argument is a literal True here, and the summary row is
        ' written whatever the check finds.
        On Error GoTo ErrMsg
        Dim objWebApplication As SPWebApplication
        Dim objWebApplications As SPWebApplicationCollection
        Dim objSiteCollections As SPSiteCollection
        Dim objSiteCollection As SPSite
        Dim permissionWeb As SPWeb = Nothing
        Dim uzZone As SPUrlZone
        ' The zone is taken from _targetUrl once and is used only when the error handler builds a
        ' URI for the log.
        uzZone = CommonFunctions.FindUrlZone(_targetUrl)
        ReportProgress("Connecting to SharePoint...", 0)
        objWebApplications = SPWebService.ContentService.WebApplications
        If _scopeMode = 1 Then
            Common.GUserPermissionError = False
            ' In this branch progress is counted per web application, not per site collection.
            ' Three web applications give a total of 3, however many sites each holds.
            _totalCount = objWebApplications.Count
            _processedCount = 0
            Common.GUserPermissionError = False
            If Not objWebApplications Is Nothing Then
                For Each objWebApplication In objWebApplications
                    If Not objWebApplication Is Nothing Then
                        ' A cancel request returns at once, between web applications or between
                        ' site collections, and no further rows are written.
                        If ShouldCancel() = True Then Exit Sub
                        _processedCount = _processedCount + 1
                        If _totalCount = 0 Then _totalCount = 1
                        objSiteCollections = objWebApplication.Sites
                        For Each objSiteCollection In objSiteCollections
                            If ShouldCancel() = True Then Exit Sub
                            If Not objSiteCollection Is Nothing Then
                                permissionWeb = objSiteCollection.OpenWeb
                                CheckWebPermissions(permissionWeb, objWebApplication, True)
                                permissionWeb.Dispose()
                                permissionWeb = Nothing
                                WriteSiteCollectionSummary(objWebApplication, objSiteCollection)
                                ' Whenever _marqueeText holds text, the marquee is switched off
                                ' after each site collection has been handled.
                                If Not String.IsNullOrEmpty(_marqueeText) Then
                                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                                End If
                                objSiteCollection.Dispose()
                            End If
                        Next
                    End If
                Next
                objWebApplication = Nothing
                objSiteCollections = Nothing
                objSiteCollection = Nothing
                ' Central Administration is reached through SPAdministrationWebApplication.Local
                ' instead of the content service collection, so its site collections are walked in
                ' a second pass. That pass neither checks ShouldCancel nor advances
                ' _processedCount.
                objWebApplication = SPAdministrationWebApplication.Local
                objSiteCollections = objWebApplication.Sites
                For Each objSiteCollection In objSiteCollections
                    If Not objSiteCollection Is Nothing Then
                        permissionWeb = objSiteCollection.OpenWeb
                        CheckWebPermissions(permissionWeb, objWebApplication, True)
                        permissionWeb.Dispose()
                        permissionWeb = Nothing
                        WriteSiteCollectionSummary(objWebApplication, objSiteCollection)
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If
                    End If
                    objSiteCollection.Dispose()
                Next
                objWebApplication = Nothing
                objSiteCollections = Nothing
                objWebApplications = Nothing
            End If
        Else

            ' Connecting through a Specific Web Application

            objWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            ' Here the walk is limited to the web application resolved from _targetUrl, and
            ' progress is counted per site collection.
            objSiteCollections = objWebApplication.Sites
            _totalCount = objSiteCollections.Count
            _processedCount = 0
            For Each objSiteCollection In objSiteCollections
                If ShouldCancel() = True Then Exit Sub
                _processedCount = _processedCount + 1
                If _totalCount = 0 Then _totalCount = 1
                ' Unlike the all-farm branch, this loop has no Nothing check before opening the
                ' root web.
                permissionWeb = objSiteCollection.OpenWeb
                CheckWebPermissions(permissionWeb, objWebApplication, True)
                permissionWeb.Dispose()
                permissionWeb = Nothing
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
                WriteSiteCollectionSummary(objWebApplication, objSiteCollection)
                objSiteCollection.Dispose()
            Next
            objSiteCollections = Nothing
            objWebApplication = Nothing
        End If
        ' Forces a garbage collection once the walk ends. A cancelled run returns earlier and
        ' skips it.
        System.GC.Collect()
        Exit Sub
ErrMsg:
        Dim oErrors As IErrorLogWriter
        oErrors = ErrorLog.ActiveErrorLogWriter
        ' The log names the web application by its URI in the _targetUrl zone. When no web
        ' application is assigned yet, it uses _targetUrl itself.
        oErrors.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionSummaryInformation()", Err.Number & vbTab & CStr(Err.Description) & vbTab & If(objWebApplication Is Nothing, _targetUrl, objWebApplication.GetResponseUri(uzZone).ToString))
        Resume Next
    End Sub
    ''' <summary>
    ''' Function to write Summary Information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteSiteCollectionSummary(ByVal objWebApplication As SPWebApplication, ByVal objSiteCollection As SPSite)
        ' The sub-web count is filled in by GetSubWebsCount2 through its argument, and starts at
        ' zero for each call.
        Dim lngSubWebCount As Long
        On Error GoTo ErrMsg
        Dim bSiteCollection As Boolean = False
        If Not objWebApplication Is Nothing Then
            'Ado.net implementation
            Dim drSiteCollection As DataRow
            drSiteCollection = _reportTable.NewRow()
            Dim uzZone As SPUrlZone

            ' Uses the same naming rule as the web application summary: Central Administration
            ' gets the name derived from its response URI, and any other web application gets its
            ' Name.
            If objWebApplication.IsAdministrationWebApplication = True Then
                uzZone = CommonFunctions.FindUrlZone(_targetUrl)
                drSiteCollection("Web Application") = CommonFunctions2.GetCentralAdminName2(objWebApplication.GetResponseUri(uzZone).ToString)
            Else
                drSiteCollection("Web Application") = objWebApplication.Name
            End If

            drSiteCollection("Site Collection URL") = objSiteCollection.Url
            ' The root web is opened once for the row and disposed once the row is written.
            Dim rootWeb As SPWeb = objSiteCollection.OpenWeb
            drSiteCollection("Created Date") = rootWeb.Created
            drSiteCollection("Last Item Modified Date") = rootWeb.LastItemModifiedDate
            drSiteCollection("Last Content Modified Date") = objSiteCollection.LastContentModifiedDate
            drSiteCollection("Last Security Modified Date") = objSiteCollection.LastSecurityModifiedDate
            ' If the owner or one of its properties fails, the handler logs the site URL and
            ' Resume Next leaves that owner column unset.
            drSiteCollection("Primary Owner Name") = objSiteCollection.Owner.LoginName
            drSiteCollection("Primary Owner Display Name") = objSiteCollection.Owner.Name
            drSiteCollection("Primary Owner E-Mail") = objSiteCollection.Owner.Email
            If Not objSiteCollection.SecondaryContact Is Nothing Then
                ' VB string comparison treats Nothing as equal to "". A Nothing login name,
                ' display name or e-mail therefore yields "" here rather than a null value. All
                ' three secondary columns stay unset when there is no secondary contact at all.
                drSiteCollection("Secondary Owner Name") = IIf(objSiteCollection.SecondaryContact.LoginName <> "", objSiteCollection.SecondaryContact.LoginName, "")
                drSiteCollection("Secondary Owner Display Name") = IIf(objSiteCollection.SecondaryContact.Name <> "", objSiteCollection.SecondaryContact.Name, "")
                drSiteCollection("Secondary Owner E-Mail") = IIf(objSiteCollection.SecondaryContact.Email <> "", objSiteCollection.SecondaryContact.Email, "")
            End If
            CommonFunctions2.GetSubWebsCount2(rootWeb, lngSubWebCount)
            ' A positive count is reduced by one before it is reported. For example, 5 becomes 4
            ' and 1 becomes 0, while 0 stays 0.
            If lngSubWebCount > 0 Then
                lngSubWebCount = lngSubWebCount - 1
            End If
            drSiteCollection("Number of sub-webs") = lngSubWebCount
            drSiteCollection("Number of Users") = rootWeb.Users.Count
            ' This column is filled from the number of role definitions on the root web.
            drSiteCollection("Number of Groups") = rootWeb.RoleDefinitions.Count

            drSiteCollection("Number of Alerts") = rootWeb.Alerts.Count
            ' The retention period is written only when trimming is on.
            drSiteCollection("Automatically Trim the Audit Log") = objSiteCollection.TrimAuditLog.ToString()
            If objSiteCollection.TrimAuditLog Then drSiteCollection("Audit Log Trimming Retention Period") = objSiteCollection.AuditLogTrimmingRetention
            ' The content database name is the last column set; the row is then added, sent and
            ' cleared in the same way as the web application summary.
            drSiteCollection("Content Database Name") = objSiteCollection.ContentDatabase.Name


            _reportTable.Rows.Add(drSiteCollection)

            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If bSiteCollection = False Then
                ReportProgress("Retrieving " & ReportName & " information for '" & objWebApplication.Name & "'", 0)
                bSiteCollection = True
            End If
            If Not drSiteCollection Is Nothing Then
                drSiteCollection = Nothing
            End If
            ' Because errors resume at the next statement, this line is still reached after a
            ' failed column, so the root web is disposed in that case too. The guard covers a
            ' failed OpenWeb.
            If Not rootWeb Is Nothing Then rootWeb.Dispose()
        End If
        Exit Sub
ErrMsg:
        Dim oErrors As IErrorLogWriter
        oErrors = ErrorLog.ActiveErrorLogWriter
        ' Errors here are logged with the site collection URL.
        oErrors.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionSummaryInfoIntoDB()", Err.Number & vbTab & CStr(Err.Description) & vbTab & objSiteCollection.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Walks site collections in the same two scopes as CollectWebApplicationSites. Here, however,
    ''' the result of CheckWebPermissions is held in bHasPermission and passed to
    ''' WriteSiteCollectionAdministrators, which fetches administrators only when it is True.
    ''' </summary>
    Private Sub CollectSiteCollectionAdministrators()
        Dim intProgress As Integer
        On Error GoTo ErrMsg
        Dim bHasPermission As Boolean
        Dim objSiteCollection As SPSite
        Dim objSiteCollections As SPSiteCollection
        Dim objSubweb As SPWeb = Nothing
        Dim objWebApplication As SPWebApplication
        Dim objWebApplications As SPWebApplicationCollection
        Dim uzZone As SPUrlZone
        uzZone = CommonFunctions.FindUrlZone(_targetUrl)
        objWebApplications = SPWebService.ContentService.WebApplications
        If _scopeMode = 1 Then
            Common.GUserPermissionError = False
            ReportProgress("Connecting to SharePoint...", 0)
            _totalCount = objWebApplications.Count
            _processedCount = 0
            Common.GUserPermissionError = False
            If Not objWebApplications Is Nothing Then
                For Each objWebApplication In objWebApplications
                    If Not objWebApplication Is Nothing Then
                        If ShouldCancel() = True Then Exit Sub
                        _processedCount = _processedCount + 1
                        If _totalCount = 0 Then _totalCount = 1
                        ' The zero guard above comes before this division. The value is a rounded
                        ' percentage: the second of three web applications gives CInt(66.67) = 67,
                        ' and four of four gives 100.
                        intProgress = CInt(_processedCount / _totalCount * 100)
                        ReportProgress("Retrieving " & ReportName & " information for '" & objWebApplication.Name & "'", intProgress)
                        objSiteCollections = objWebApplication.Sites
                        For Each objSiteCollection In objSiteCollections
                            If Not objSiteCollection Is Nothing Then
                                objSubweb = objSiteCollection.OpenWeb
                                ' The flag is reset to True before each check, so one site
                                ' collection's result never carries into the next. The writer
                                ' receives whatever value the check leaves.
                                bHasPermission = True
                                CheckWebPermissions(objSubweb, objWebApplication, bHasPermission)
                                WriteSiteCollectionAdministrators(objWebApplication, objSiteCollection, bHasPermission)
                                ReportProgress("Retrieving " & ReportName & " information for '" & objSiteCollection.OpenWeb.Title & "' in ' " & objWebApplication.Name & "'", intProgress)
                                If Not String.IsNullOrEmpty(_marqueeText) Then
                                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                                End If
                                objSiteCollection.Dispose()
                                objSiteCollection = Nothing
                            End If
                        Next
                        ' Clearing the loop variable here is what makes the error handler log
                        ' _targetUrl instead of a URI if a later statement in this iteration errors.
                        ' The next iteration reassigns it.
                        objWebApplication = Nothing
                    End If
                Next

                objWebApplication = Nothing
                objSiteCollections = Nothing
                objSiteCollection = Nothing
                ' The Central Administration pass reuses intProgress, so its messages show the
                ' last percentage reached in the content pass.
                objWebApplication = SPAdministrationWebApplication.Local
                objSiteCollections = objWebApplication.Sites
                For Each objSiteCollection In objSiteCollections
                    If Not objSiteCollection Is Nothing Then
                        objSubweb = objSiteCollection.OpenWeb
                        bHasPermission = True
                        CheckWebPermissions(objSubweb, objWebApplication, bHasPermission)
                        WriteSiteCollectionAdministrators(objWebApplication, objSiteCollection, bHasPermission)
                        ReportProgress("Retrieving " & ReportName & " information for '" & objSiteCollection.OpenWeb.Title & "' in 'Central Administration'", intProgress)
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If
                    End If
                Next
                objSiteCollections = Nothing
                objWebApplications = Nothing
            End If
        Else

            ' Connecting through a Specific Web Application

            objWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            objSiteCollections = objWebApplication.Sites
            ' In this scope the percentage is per site collection. The second of four site
            ' collections is reported as CInt(2 / 4 * 100) = 50.
            _totalCount = objSiteCollections.Count
            _processedCount = 0
            For Each objSiteCollection In objSiteCollections
                If ShouldCancel() = True Then Exit Sub
                objSubweb = objSiteCollection.OpenWeb
                bHasPermission = True
                CheckWebPermissions(objSubweb, objWebApplication, bHasPermission)
                ' The counter advances only after the permission check, so the percentage sent
                ' below already includes the current site collection.
                _processedCount = _processedCount + 1
                If _totalCount = 0 Then _totalCount = 1
                WriteSiteCollectionAdministrators(objWebApplication, objSiteCollection, bHasPermission)
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
                ReportProgress("Retrieving details for '" & objSubweb.Title & "'", CInt(_processedCount / _totalCount * 100))
            Next
            objSiteCollections = Nothing
        End If
        If Not objSubweb Is Nothing Then
            objSubweb.Close()
            objSubweb.Dispose()
            objSubweb = Nothing
        End If

        System.GC.Collect()
        Exit Sub
ErrMsg:
        Dim oErrors As IErrorLogWriter
        oErrors = ErrorLog.ActiveErrorLogWriter
        ' Same logging rule as the site summary collector: the URI in the _targetUrl zone when a
        ' web application is set, otherwise _targetUrl.
        oErrors.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionAdministratorsInformation()", Err.Number & vbTab & CStr(Err.Description) & vbTab & If(objWebApplication Is Nothing, _targetUrl, objWebApplication.GetResponseUri(uzZone).ToString))
        Resume Next
    End Sub


    ''' <summary>
    ''' Function to write Site Collection Administrators
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteSiteCollectionAdministrators(ByVal objWebApplication As SPWebApplication, ByVal objSiteCollection As SPSite, ByVal bHasPermission As Boolean)
        ' Writes one row per entry in the administrator arrays. The four arrays are read with the
        ' same index, so whatever CollectSiteAdmins leaves in them must be at least as long as
        ' arrAdminType.
        Dim arrAdminType As String()
        Dim arrAdminName As String()
        Dim arrAdminLoginName As String()
        Dim arrAdminEmail As String()
        On Error GoTo ErrMsg
        Dim intNOAdmin As Long

        'Ado.net implementation
        Dim drSiteAdmin As DataRow
        Dim uzZone As SPUrlZone
        If Not objWebApplication Is Nothing And Not objSiteCollection Is Nothing Then

            ' ReDim Preserve on an unassigned array creates a single element. Each array therefore
            ' starts with one empty entry, so a site collection without permission, or with no
            ' administrators returned, still gets exactly one row with blank administrator
            ' columns.
            ReDim Preserve arrAdminType(0)
            arrAdminType(0) = ""
            ReDim Preserve arrAdminName(0)
            arrAdminName(0) = ""
            ReDim Preserve arrAdminLoginName(0)
            arrAdminLoginName(0) = ""
            ReDim Preserve arrAdminEmail(0)
            arrAdminEmail(0) = ""

            If bHasPermission = True Then
                CollectSiteAdmins(objSiteCollection, arrAdminType, arrAdminName, arrAdminLoginName, arrAdminEmail)
            End If
            ' The loop follows arrAdminType's bounds. If CollectSiteAdmins leaves entries 0 to 2,
            ' three rows are written, each repeating the web application and site URL.
            For intNOAdmin = LBound(arrAdminType) To UBound(arrAdminType)

                uzZone = CommonFunctions.FindUrlZone(_targetUrl)
                drSiteAdmin = _reportTable.NewRow()
                If objWebApplication.IsAdministrationWebApplication = True Then
                    drSiteAdmin("Web Application") = CommonFunctions2.GetCentralAdminName2(objWebApplication.GetResponseUri(uzZone).ToString)
                Else
                    drSiteAdmin("Web Application") = objWebApplication.Name
                End If
                drSiteAdmin("Site Collection URL") = objSiteCollection.Url
                ' Created Date is filled only when permission was confirmed. Otherwise the column
                ' is left unset.
                If bHasPermission = True Then
                    drSiteAdmin("Created Date") = objSiteCollection.OpenWeb.Created
                End If
                drSiteAdmin("Admin Type") = arrAdminType(intNOAdmin)
                drSiteAdmin("Admin Name") = arrAdminName(intNOAdmin)
                drSiteAdmin("Admin Login Name") = arrAdminLoginName(intNOAdmin)
                drSiteAdmin("Admin E-Mail") = arrAdminEmail(intNOAdmin)
                ''Ado.net implementation
                _reportTable.Rows.Add(drSiteAdmin)

                ' Each administrator row is sent on its own and then cleared before the next index
                ' is processed.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If Not drSiteAdmin Is Nothing Then
                    drSiteAdmin = Nothing
                End If
            Next
        End If
        Exit Sub
ErrMsg:
        Dim oErrors As IErrorLogWriter
        oErrors = ErrorLog.ActiveErrorLogWriter
        ' The log line ends with the site collection URL, and Resume Next continues with the next
        ' statement, which is often the next administrator row.
        oErrors.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionAdministratorsInfoIntoDB()", Err.Number & vbTab & CStr(Err.Description) & vbTab & objSiteCollection.Url)
        Resume Next
    End Sub
#End Region

End Class
