' Builds the rows of a SharePoint web application report and writes them to the database one row
' at a time. There are three kinds of row: one summary row per web application, one per site
' collection, and one per site collection administrator. ProcessSiteCollections and
' ProcessSiteCollectionAdministrators walk the farm. With scope 1 they cover every content web
' application and then Central Administration; otherwise they cover only the web application
' holding _siteUrl. For each site they run CheckWebPermissions and then call a writer. Each writer
' fills one DataRow of the shared _reportTable, sends it through _reportAdapter.Update and then
' clears the table. Errors are logged through ErrorLog, and the On Error methods resume at the
' next statement, so one failing step does not end the walk.
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class WebApplicationReport
    Implements IPermissionReporter


#Region "Private Variables"
#End Region

#Region "Web Application Summary Information"

    ''' <summary>
    ''' Writes one summary row for webApp: its name, version, the settings of the first IIS zone
    ''' found, application pool details and its content database names joined by commas. A Nothing
    ''' webApp writes nothing. Any exception is caught and logged with the web application name, so
    ''' the caller never sees it.
    ''' </summary>
    Private Sub WriteWebApplicationSummary(ByVal webApp As SPWebApplication)
        Try

            ' The flag is a local that starts False on every call, so the progress message below
            ' goes out once per call.
            Dim iLogCount As Boolean = False

            If webApp IsNot Nothing Then

#Region "Write Web Application Summary Information into DB"

                Dim row As DataRow
                ' The row takes its columns from _reportTable's schema. Assigning a column the
                ' table lacks throws, and the Catch then logs it before the row is ever added.
                row = Me._reportTable.NewRow()
                '--------------------------------------------------------------------------------


                Dim zone As SPUrlZone
                ' The zone is derived from _siteUrl, not from webApp. It is only used to build the
                ' Central Administration display name.
                zone = CommonFunctions.FindUrlZone(_siteUrl)


                ' Central Administration is shown by the name GetCentralAdminName2 derives from
                ' its response URL. Every other web application uses its own Name.
                If webApp.IsAdministrationWebApplication Then
                    row("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(zone).ToString)
                Else
                    row("Web Application") = webApp.Name
                End If

                row("Version") = webApp.Version

                ' Only the first zone found is reported, checked in the order Default, Custom,
                ' Extranet, Internet, Intranet. For example, a web application configured only for
                ' Internet and Intranet gets Zone = Internet, and the Intranet settings are
                ' ignored. If none of the five keys exists, the zone, authentication, host, port
                ' and SSL columns stay unset.
                If webApp.IisSettings.ContainsKey(SPUrlZone.[Default]) Then

                    row("Zone") = "Default"
                    row("Allow Anonymous") = webApp.IisSettings.Item(SPUrlZone.[Default]).AllowAnonymous
                    row("Authentication Mode") = webApp.IisSettings.Item(SPUrlZone.[Default]).AuthenticationMode.ToString
                    ' The provider column depends only on DisableKerberos: True reports NTLM and
                    ' False reports Kerberos, whatever the authentication mode is.
                    If webApp.IisSettings.Item(SPUrlZone.[Default]).DisableKerberos Then
                        row("Authentication Provider") = "NTLM"
                    Else
                        row("Authentication Provider") = "Kerberos"
                    End If

                    row("Host Name") = webApp.GetResponseUri(SPUrlZone.[Default]).Host
                    row("Port Number") = webApp.GetResponseUri(SPUrlZone.[Default]).Port
                    row("Use Secure Sockets Layer") = webApp.GetResponseUri(SPUrlZone.[Default]).AbsoluteUri.ToLower().StartsWith("https://")

                ElseIf webApp.IisSettings.ContainsKey(SPUrlZone.Custom) Then

                    row("Zone") = "Custom"
                    row("Allow Anonymous") = webApp.IisSettings.Item(SPUrlZone.Custom).AllowAnonymous
                    row("Authentication Mode") = webApp.IisSettings.Item(SPUrlZone.Custom).AuthenticationMode.ToString
                    If webApp.IisSettings.Item(SPUrlZone.Custom).DisableKerberos Then
                        row("Authentication Provider") = "NTLM"
                    Else
                        row("Authentication Provider") = "Kerberos"
                    End If

                    row("Host Name") = webApp.GetResponseUri(SPUrlZone.Custom).Host
                    row("Port Number") = webApp.GetResponseUri(SPUrlZone.Custom).Port
                    row("Use Secure Sockets Layer") = webApp.GetResponseUri(SPUrlZone.Custom).AbsoluteUri.ToLower().StartsWith("https://")

                ElseIf webApp.IisSettings.ContainsKey(SPUrlZone.Extranet) Then

                    row("Zone") = "Extranet"
                    row("Allow Anonymous") = webApp.IisSettings.Item(SPUrlZone.Extranet).AllowAnonymous
                    row("Authentication Mode") = webApp.IisSettings.Item(SPUrlZone.Extranet).AuthenticationMode.ToString
                    If webApp.IisSettings.Item(SPUrlZone.Extranet).DisableKerberos Then
                        row("Authentication Provider") = "NTLM"
                    Else
                        row("Authentication Provider") = "Kerberos"
                    End If

                    row("Host Name") = webApp.GetResponseUri(SPUrlZone.Extranet).Host
                    row("Port Number") = webApp.GetResponseUri(SPUrlZone.Extranet).Port
                    row("Use Secure Sockets Layer") = webApp.GetResponseUri(SPUrlZone.Extranet).AbsoluteUri.ToLower().StartsWith("https://")

                ElseIf webApp.IisSettings.ContainsKey(SPUrlZone.Internet) Then

                    row("Zone") = "Internet"
                    row("Allow Anonymous") = webApp.IisSettings.Item(SPUrlZone.Internet).AllowAnonymous
                    row("Authentication Mode") = webApp.IisSettings.Item(SPUrlZone.Internet).AuthenticationMode.ToString
                    If webApp.IisSettings.Item(SPUrlZone.Internet).DisableKerberos Then
                        row("Authentication Provider") = "NTLM"
                    Else
                        row("Authentication Provider") = "Kerberos"
                    End If

                    row("Host Name") = webApp.GetResponseUri(SPUrlZone.Internet).Host
                    row("Port Number") = webApp.GetResponseUri(SPUrlZone.Internet).Port
                    row("Use Secure Sockets Layer") = webApp.GetResponseUri(SPUrlZone.Internet).AbsoluteUri.ToLower().StartsWith("https://")

                ElseIf webApp.IisSettings.ContainsKey(SPUrlZone.Intranet) Then

                    row("Zone") = "Intranet"
                    row("Allow Anonymous") = webApp.IisSettings.Item(SPUrlZone.Intranet).AllowAnonymous
                    row("Authentication Mode") = webApp.IisSettings.Item(SPUrlZone.Intranet).AuthenticationMode.ToString
                    If webApp.IisSettings.Item(SPUrlZone.Intranet).DisableKerberos Then
                        row("Authentication Provider") = "NTLM"
                    Else
                        row("Authentication Provider") = "Kerberos"
                    End If

                    row("Host Name") = webApp.GetResponseUri(SPUrlZone.Intranet).Host
                    row("Port Number") = webApp.GetResponseUri(SPUrlZone.Intranet).Port
                    row("Use Secure Sockets Layer") = webApp.GetResponseUri(SPUrlZone.Intranet).AbsoluteUri.ToLower().StartsWith("https://")

                End If

                ' The application pool and database columns are filled whichever zone branch ran,
                ' including when none did.
                row("Application Pool Name") = webApp.ApplicationPool.Name.ToString
                row("Application Pool Status") = webApp.ApplicationPool.Status.ToString
                row("Identity Type") = webApp.ApplicationPool.CurrentIdentityType.ToString
                row("User Name") = webApp.ApplicationPool.Username
                row("Number of Content Databases") = webApp.ContentDatabases.Count

                Dim contentDatabas As String
                contentDatabas = ""
                ' Each database name is appended with a trailing separator, so databases A and B
                ' give "A, B, " before trimming.
                For Each c As Microsoft.SharePoint.Administration.SPContentDatabase In webApp.ContentDatabases
                    contentDatabas = contentDatabas + c.Name + ", "
                Next
                ' The trailing ", " is cut by keeping all but the last two characters, so "A, B, "
                ' becomes "A, B". With no content databases the string stays empty and is written
                ' as an empty value.
                If contentDatabas <> "" Then
                    If contentDatabas.EndsWith(", ") Then
                        contentDatabas = Mid(contentDatabas, 1, Len(contentDatabas) - 2)
                    End If
                End If

                row("Content Databases") = contentDatabas

                ' The row is inserted through the adapter at once. The table is then cleared so
                ' that the next Update sends only the next row.
                Me._reportTable.Rows.Add(row)
                _reportAdapter.Update(Me._reportTable)
                If Not row Is Nothing Then
                    row = Nothing
                End If
                Me._reportTable.Rows.Clear()

#End Region

                If Not iLogCount = True Then
                    Controller("Retrieving " & _reportName & " information for '" & webApp.Name & "'", 0)
                    iLogCount = True
                End If

            End If

        Catch ex As Exception
            ' The log entry joins the exception message and the web application name with no
            ' separator.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSummaryInformation()", ex.Message + webApp.Name)
        End Try
    End Sub

#End Region

#Region "Web Application Site Collection Summary Information"

    ''' <summary>
    ''' Walks site collections and, for each one, runs CheckWebPermissions on a freshly opened web
    ''' and then writes its summary row with WriteSiteCollectionSummary. With _reportScope equal to
    ''' 1 it visits every content web application and then the local Central Administration web
    ''' application. Any other scope visits only the web application that contains _siteUrl. A True
    ''' result from CheckUserCancekList leaves the method immediately.
    ''' </summary>
    Private Sub ProcessSiteCollections()
        ' The handler ends with Resume Next, so a failing statement is logged and execution
        ' continues with the statement after it. One bad site collection therefore does not stop
        ' the loop.
        On Error GoTo ErrorHandler

        Dim osite As SPSite
        Dim permissionWeb As SPWeb = Nothing
        Dim oSiteCollections As SPSiteCollection = Nothing
        Controller("Connecting to SharePoint...", 0)
        Dim oWebApplication As SPWebApplication
        'Retrieving all Web Application
        Dim oWebApplications As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        Dim zone As SPUrlZone

        If _reportScope = 1 Then

            ' The shared permission-error flag is cleared before any permission check runs in this
            ' walk.
            Common.GUserPermissionError = False

            Common.GUserPermissionError = False
            If Not oWebApplications Is Nothing Then 'Checking oWebApplications is not Equal to nothing

                For Each oWebApplication In oWebApplications
                    'Retrieving Web Application
                    If Not oWebApplication Is Nothing Then 'Checking Web Application is not Equal to nothing
                        If CheckUserCancekList() Then
                            Exit Sub
                        End If
                        ' The processed count rises once per web application, not once per site
                        ' collection.
                        _processedSiteCount += 1
                        oSiteCollections = oWebApplication.Sites ' For getting all sites 
                        For Each osite In oSiteCollections
                            If CheckUserCancekList() Then
                                Exit Sub
                            End If
                            If Not osite Is Nothing Then 'Checking operating sites is not Equal to nothing
                                ' This web is opened only for the permission check and is disposed
                                ' right after it. WriteSiteCollectionSummary opens its own root
                                ' web.
                                permissionWeb = osite.OpenWeb()
                                CheckWebPermissions(permissionWeb, oWebApplication, True)
                                permissionWeb.Dispose()
                                permissionWeb = Nothing
                                WriteSiteCollectionSummary(oWebApplication, osite)
                                ' A marquee update is raised after each site, but only when
                                ' marquee text has been set.
                                If Not String.IsNullOrEmpty(_marqueeText) Then
                                    StatusUpdateSource.OnTaskRunnerMarquee(True)
                                End If
                                ' Each SPSite is disposed after its row is written, before the
                                ' enumerator moves to the next one.
                                osite.Dispose()
                            End If
                        Next
                    End If
                Next
                oWebApplication = Nothing
                oSiteCollections = Nothing
                osite = Nothing
                'Write the Administration Web Application
                oWebApplication = SPAdministrationWebApplication.Local
                oSiteCollections = oWebApplication.Sites
                For Each osite In oSiteCollections
                    'Get the Administration Web Application Collection
                    If Not osite Is Nothing Then
                        permissionWeb = osite.OpenWeb()
                        CheckWebPermissions(permissionWeb, oWebApplication, True)
                        permissionWeb.Dispose()
                        permissionWeb = Nothing
                        WriteSiteCollectionSummary(oWebApplication, osite)
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(True)
                        End If
                        osite.Dispose()
                    End If
                Next
                oWebApplications = Nothing
            End If
        Else

            ' Lookup finds the web application that owns _siteUrl. All of its site collections are
            ' then processed, not only the one at that URL.
            oWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))

            oSiteCollections = oWebApplication.Sites
            For Each osite In oSiteCollections
                If CheckUserCancekList() Then
                    Exit Sub
                End If
                permissionWeb = osite.OpenWeb()
                CheckWebPermissions(permissionWeb, oWebApplication, True)
                permissionWeb.Dispose()
                permissionWeb = Nothing
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(True)
                End If
                WriteSiteCollectionSummary(oWebApplication, osite)
                osite.Dispose()

            Next

            oSiteCollections = Nothing
            oWebApplication = Nothing
        End If

        Exit Sub

ErrorHandler:
        ' zone is only assigned here, from _siteUrl. The log names the web application by its
        ' response URL for that zone, or by _siteUrl when no web application has been assigned
        ' yet.
        zone = CommonFunctions.FindUrlZone(_siteUrl)
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & If(oWebApplication Is Nothing, _siteUrl, oWebApplication.GetResponseUri(zone).ToString))
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row for a site collection. The row holds dates from the root web and the SPSite,
    ''' primary and secondary owner details, counts of sub-webs, users, role definitions and alerts,
    ''' the audit-trim settings and the content database name. Nothing is written when webApp is
    ''' Nothing.
    ''' </summary>
    Private Sub WriteSiteCollectionSummary(ByVal webApp As SPWebApplication, ByVal site As SPSite)
        ' On error, the failing step is logged with the site URL and execution continues at the
        ' next statement. A single failing column is left unset, and the rest of the row is still
        ' written.
        On Error GoTo ErrorHandler

        ' This local starts False on every call, so the progress message is sent once for each
        ' site collection written.
        Dim iLogCount As Boolean = False
        If Not webApp Is Nothing Then
            Dim row As DataRow
            row = Me._reportTable.NewRow()

            If webApp.IsAdministrationWebApplication Then
                Dim zone As SPUrlZone
                zone = CommonFunctions.FindUrlZone(_siteUrl)
                row("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(zone).ToString)
            Else
                row("Web Application") = webApp.Name
            End If

            row("Site Collection URL") = site.Url
            ' The root web is opened once for the row and disposed once the row is written.
            Dim rootWeb As SPWeb = site.OpenWeb()
            row("Created Date") = rootWeb.Created
            row("Last Item Modified Date") = rootWeb.LastItemModifiedDate
            row("Last Content Modified Date") = site.LastContentModifiedDate
            row("Last Security Modified Date") = site.LastSecurityModifiedDate
            row("Primary Owner Name") = site.Owner.LoginName
            row("Primary Owner Display Name") = site.Owner.Name
            row("Primary Owner E-Mail") = site.Owner.Email
            ' The three secondary owner columns stay unset when the site has no secondary contact.
            If (Not site.SecondaryContact Is Nothing) Then
                row("Secondary Owner Name") = IIf(Not site.SecondaryContact.LoginName.ToString() = "", site.SecondaryContact.LoginName.ToString(), "")
                row("Secondary Owner Display Name") = IIf(Not site.SecondaryContact.Name.ToString() = "", site.SecondaryContact.Name.ToString(), "")
                row("Secondary Owner E-Mail") = IIf(Not site.SecondaryContact.Email.ToString() = "", site.SecondaryContact.Email.ToString(), "")
            End If
            Dim iCount As Long
            ' iCount starts at 0 and is passed to CountSubWebs to be filled. The result is then
            ' lowered by one unless it is zero, so 5 is written as 4 and 0 stays 0.
            CommonFunctions2.CountSubWebs(rootWeb, iCount)
            If iCount > 0 Then iCount = iCount - 1

            row("Number of sub-webs") = iCount
            row("Number of Users") = rootWeb.Users.Count
            row("Number of Groups") = rootWeb.RoleDefinitions.Count
            row("Number of Alerts") = rootWeb.Alerts.Count
            ' The retention period column is only written when trimming is on; otherwise it stays
            ' unset.
            If site.TrimAuditLog Then
                row("Automatically Trim the Audit Log") = "True"
                row("Audit Log Trimming Retention Period") = site.AuditLogTrimmingRetention
            Else
                row("Automatically Trim the Audit Log") = "False"
            End If
            row("Content Database Name") = site.ContentDatabase.Name

            ' This uses the same write pattern as the web application summary: insert the single
            ' row through the adapter, then empty the table for the next one.
            Me._reportTable.Rows.Add(row)
            _reportAdapter.Update(Me._reportTable)
            Me._reportTable.Rows.Clear()

            If Not row Is Nothing Then
                row = Nothing
            End If

            If Not iLogCount = True Then
                Controller("Retrieving " & _reportName & " information for '" & rootWeb.Title & "' in 'Central Administration'", 0)
                iLogCount = True
            End If
            ' The root web is disposed only after the progress message, because that message still
            ' reads its Title.
            If Not rootWeb Is Nothing Then rootWeb.Dispose()

        End If

        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionSummaryInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & site.Url)
        Resume Next

    End Sub

#End Region

#Region "Web Application Site Collection Administrators"

    ''' <summary>
    ''' Walks site collections the same way as ProcessSiteCollections, but writes administrator rows
    ''' through WriteAdministratorRows instead of a summary row. Scope 1 covers every content web
    ''' application and then Central Administration. Any other scope covers only the web application
    ''' that contains _siteUrl. A True result from CheckUserCancekList leaves the method at once.
    ''' </summary>
    Private Sub ProcessSiteCollectionAdministrators()
        On Error GoTo ErrorHandler

        Dim istrueORFalse As Boolean
        Dim osite As SPSite
        Dim oSiteCollections As SPSiteCollection
        Dim oWeb As SPWeb = Nothing
        Dim oWebApplication As SPWebApplication
        'Retrieving all Web Application
        Dim oWebApplications As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        Dim zone As SPUrlZone

        If _reportScope = 1 Then

            Common.GUserPermissionError = False
            ' The connecting message is sent only for scope 1 here, while ProcessSiteCollections
            ' sends it for every scope.
            Controller("Connecting to SharePoint...", 0)
            Common.GUserPermissionError = False

            If Not oWebApplications Is Nothing Then
                For Each oWebApplication In oWebApplications
                    'Retrieving Web Application
                    If Not oWebApplication Is Nothing Then
                        If CheckUserCancekList() Then
                            Exit Sub
                        End If
                        oSiteCollections = oWebApplication.Sites
                        For Each osite In oSiteCollections
                            'Retrieving operating sites
                            If Not osite Is Nothing Then
                                oWeb = osite.OpenWeb()
                                ' The flag is reset to True for each site and passed to both
                                ' CheckWebPermissions and WriteAdministratorRows. In
                                ' WriteAdministratorRows it decides whether the admin list is read
                                ' and whether the Created Date column is filled.
                                istrueORFalse = True
                                CheckWebPermissions(oWeb, oWebApplication, istrueORFalse)
                                WriteAdministratorRows(oWebApplication, osite, istrueORFalse)
                                If Not String.IsNullOrEmpty(_marqueeText) Then
                                    StatusUpdateSource.OnTaskRunnerMarquee(True)
                                End If
                            End If
                        Next
                    End If
                Next
                oWebApplication = Nothing
                oSiteCollections = Nothing
                osite = Nothing

                'Write the Administration Web Application
                oWebApplication = SPAdministrationWebApplication.Local
                oSiteCollections = oWebApplication.Sites
                For Each osite In oSiteCollections
                    If Not osite Is Nothing Then
                        oWeb = osite.OpenWeb()
                        istrueORFalse = True
                        CheckWebPermissions(oWeb, oWebApplication, istrueORFalse)
                        WriteAdministratorRows(oWebApplication, osite, istrueORFalse)
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(True)
                        End If

                        osite.Dispose()
                    End If
                Next
                oSiteCollections = Nothing
                oWebApplications = Nothing
            End If
        Else
            oWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))
            oSiteCollections = oWebApplication.Sites
            For Each osite In oSiteCollections
                If CheckUserCancekList() Then
                    Exit Sub
                End If

                oWeb = osite.OpenWeb()
                istrueORFalse = True
                CheckWebPermissions(oWeb, oWebApplication, istrueORFalse)
                WriteAdministratorRows(oWebApplication, osite, istrueORFalse)
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(True)
                End If
                osite.Dispose()

            Next
            oSiteCollections = Nothing

        End If
        ' Close and Dispose run on whichever web oWeb still holds after the loops finish.
        If Not oWeb Is Nothing Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If

        Exit Sub

ErrorHandler:
        ' zone is only assigned here, from _siteUrl, so the log can name the web application by
        ' its response URL, or by _siteUrl when none has been assigned yet.
        zone = CommonFunctions.FindUrlZone(_siteUrl)
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionAdministratorsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(oWebApplication Is Nothing, _siteUrl, oWebApplication.GetResponseUri(zone).ToString))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per entry in the administrator arrays of a site collection. Each row carries
    ''' the web application name, the site URL, an optional created date and the admin's type, name,
    ''' login and e-mail. Nothing is written when webApp or site is Nothing.
    ''' </summary>
    Private Sub WriteAdministratorRows(ByVal webApp As SPWebApplication, ByVal site As SPSite, ByVal iLogCount As Boolean)
        On Error GoTo ErrorHandler

        Dim adminType() As String
        Dim admNames() As String
        Dim AdminLoginName() As String
        Dim adminEmail() As String

        If Not (webApp Is Nothing) And Not (site Is Nothing) Then

            ' Each array starts with one empty element. So when iLogCount is False, or the helper
            ' leaves the arrays at that size, exactly one row with blank admin columns is still
            ' written.
            ReDim Preserve adminType(0)
            adminType(0) = ""
            ReDim Preserve admNames(0)
            admNames(0) = ""
            ReDim Preserve AdminLoginName(0)
            AdminLoginName(0) = ""
            ReDim Preserve adminEmail(0)
            adminEmail(0) = ""

            If iLogCount = True Then
                ' The four arrays are handed to GetSiteCollectionAdminUsers2 to be filled. The
                ' loop below reads all four at the same index, so each must be at least as long as
                ' adminType.
                GetSiteCollectionAdminUsers2(site, adminType, admNames, AdminLoginName, adminEmail)
            End If

            Dim logWritten As Boolean = False
            Dim index As Long
            ' The loop bounds come from adminType alone. For example, three entries give indices 0
            ' to 2 and three rows.
            For index = LBound(adminType) To UBound(adminType)
                Dim row As DataRow
                row = Me._reportTable.NewRow()

                If webApp.IsAdministrationWebApplication Then
                    Dim zone As SPUrlZone
                    zone = CommonFunctions.FindUrlZone(_siteUrl)
                    row("Web Application") = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(zone).ToString)
                Else

                    row("Web Application") = webApp.Name
                End If

                row("Site Collection URL") = site.Url

                If iLogCount = True Then
                    ' Created Date is read from the site's web, which is opened again for every
                    ' row.
                    row("Created Date") = site.OpenWeb.Created
                End If

                row("Admin Type") = adminType(index)
                row("Admin Name") = admNames(index)
                row("Admin Login Name") = AdminLoginName(index)
                row("Admin E-Mail") = adminEmail(index)
                Me._reportTable.Rows.Add(row)

                ' Each row is inserted through the adapter before the next is built, and the table
                ' is then cleared so the row is not sent again.
                _reportAdapter.Update(Me._reportTable)
                Me._reportTable.Rows.Clear()

                If Not row Is Nothing Then
                    row = Nothing
                End If

                ' logWritten is local to this call, so the progress message goes out once per site
                ' collection, not once per admin row.
                If Not logWritten = True Then
                    Controller("Retrieving " & _reportName & " information for '" & webApp.Name & "'", 0)
                    logWritten = True
                End If
            Next
        End If

        Exit Sub

ErrorHandler:
        ' Any failing step is logged with the site URL and execution resumes after it, so the
        ' remaining rows are still attempted.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSiteCollectionAdministratorsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & site.Url)
        Resume Next
    End Sub

#End Region

End Class
