' Writes SharePoint alternate access mappings and per-zone IIS authentication settings into a
' report table one row at a time. Each row is pushed to the database through _reportAdapter and
' then cleared from _reportTable. StartReport resets the progress counters and walks the farm's
' alternate URL collections. WriteAuthenticationProviders and WriteWebApplicationSummary visit
' content web applications and then Central Administration, or, for authentication when _scopeMode
' is not 1, only the web application found from _targetUrl. Each column is filled in its own Try,
' so a failing property leaves that cell empty instead of losing the row, and failures are logged
' rather than thrown.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging

Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

    ''' <summary>
    ''' Writes one report row per alternate URL of the given web application, with its display name,
    ''' internal URL, zone and incoming URL, and saves each row before building the next.
    ''' </summary>
    Private Sub WriteAlternateUrlMappings(ByRef WebApp As SPWebApplication)
        Try
            If Not WebApp Is Nothing Then
                Dim AltUrls As SPAlternateUrlCollection = WebApp.AlternateUrls
                If Not AltUrls Is Nothing Then
                    Dim statusShown As Boolean = False
                    For Each AlternateUrl As SPAlternateUrl In AltUrls
                        If Not AlternateUrl Is Nothing Then
                            Dim AARow As DataRow = _reportTable.NewRow()
                            Try
                                ' Central Administration gets a friendlier name: the zone is
                                ' worked out from _targetUrl, the web application's response URI
                                ' in that zone is passed to GetCentralAdminName2, and any failure
                                ' along the way leaves the name empty.
                                If WebApp.IsAdministrationWebApplication Then
                                    Dim AdminZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
                                    Dim AAMUri As Uri = WebApp.GetResponseUri(AdminZone)
                                    AARow("Web Application") = CommonFunctions2.GetCentralAdminName2(AAMUri.ToString())
                                Else
                                    AARow("Web Application") = WebApp.Name
                                End If
                            Catch ex As Exception
                                AARow("Web Application") = ""
                            End Try
                            Try
                                AARow("Internal URL") = AlternateUrl.Uri.ToString()
                            Catch ex As Exception
                                AARow("Internal URL") = ""
                            End Try
                            Try
                                AARow("URL Zone") = AlternateUrl.UrlZone.ToString()
                            Catch ex As Exception
                                AARow("URL Zone") = ""
                            End Try
                            Try
                                AARow("Public URL for Zone") = AlternateUrl.IncomingUrl
                            Catch ex As Exception
                                AARow("Public URL for Zone") = ""
                            End Try

                            ' The table holds at most this one new row, so Update sends only it.
                            ' Clearing afterwards keeps the table empty for the next URL.
                            Try
                                _reportTable.Rows.Add(AARow)
                                AARow = Nothing

                                _reportAdapter.Update(_reportTable)
                                _reportTable.Rows.Clear()
                                ' The progress message goes out once per web application, after
                                ' its first row has been saved, not once per URL.
                                If statusShown = False Then
                                    ReportProgress("Retrieving " + ReportName + " information for '" + WebApp.Name + "'", 0)
                                    statusShown = True
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsIntoDB", "Table Updation", ex.Message)
                                ' Clearing on failure drops the unsaved row, which would otherwise
                                ' still be pending and be sent again with the next Update.
                                _reportTable.Rows.Clear()
                            End Try
                        End If
                    Next
                    AltUrls = Nothing
                End If
            End If
        Catch ex As Exception
            ' Reached only by errors outside the per-row handlers, such as while enumerating
            ' AltUrls; the remaining URLs of this web application are then skipped.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsIntoDB", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the shared progress counters to one item with none processed, then runs only the
    ''' farm-wide alternate URL walk.
    ''' </summary>
    Private Sub StartReport()

        _totalCount = 1
        _processedCount = 0

        ReportProgress("Working on '" + _targetUrl + "'", 0)
        WriteFarmAlternateUrls()
    End Sub

    ''' <summary>
    ''' Walks every alternate URL collection in the local farm and writes rows only for URLs that
    ''' SPWebApplication.Lookup cannot match to a web application.
    ''' </summary>
    Private Sub WriteFarmAlternateUrls()
        Dim WebApp As Microsoft.SharePoint.Administration.SPWebApplication = Nothing
        Dim Farm As Microsoft.SharePoint.Administration.SPFarm = Nothing
        Try
            Try
                ' A failure here is logged and leaves Farm as Nothing, so the whole walk below is
                ' skipped.
                Farm = Microsoft.SharePoint.Administration.SPFarm.Local
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB", "Farm Error", ex.Message)
            End Try

            If Not Farm Is Nothing Then
                Dim AltUrlCollMgr As SPAlternateUrlCollectionManager = Farm.AlternateUrlCollections
                If Not AltUrlCollMgr Is Nothing Then
                    For Each AltUrlColl As SPAlternateUrlCollection In AltUrlCollMgr
                        If Not AltUrlColl Is Nothing Then
                            ' With no web application to take a name from, the collection's
                            ' DisplayName fills the "Web Application" column for every URL in it.
                            Dim WebAppName As String = AltUrlColl.DisplayName
                            Dim statusShown As Boolean = False
                            For Each AlternateUrl As SPAlternateUrl In AltUrlColl
                                If Not AlternateUrl Is Nothing Then
                                    ' An exception from the Uri constructor or from Lookup is not
                                    ' caught per URL. It reaches the outer handler and ends the
                                    ' walk over all remaining collections.
                                    WebApp = SPWebApplication.Lookup(New Uri(AlternateUrl.Uri.ToString()))
                                    ' URLs that do resolve to a web application produce no row
                                    ' here.
                                    If WebApp Is Nothing Then

                                        Dim AARow As DataRow = _reportTable.NewRow()
                                        Try
                                            AARow("Web Application") = WebAppName
                                        Catch ex As Exception
                                            AARow("Web Application") = ""
                                        End Try
                                        Try
                                            AARow("Internal URL") = AlternateUrl.Uri.ToString()
                                        Catch ex As Exception
                                            AARow("Internal URL") = ""
                                        End Try
                                        Try
                                            AARow("URL Zone") = AlternateUrl.UrlZone.ToString()
                                        Catch ex As Exception
                                            AARow("URL Zone") = ""
                                        End Try
                                        Try
                                            AARow("Public URL for Zone") = AlternateUrl.IncomingUrl
                                        Catch ex As Exception
                                            AARow("Public URL for Zone") = ""
                                        End Try

                                        Try
                                            _reportTable.Rows.Add(AARow)
                                            AARow = Nothing

                                            _reportAdapter.Update(_reportTable)

                                            If statusShown = False Then
                                                ' Shown once per collection that has at least one
                                                ' unmatched URL, so the same message can repeat for
                                                ' several collections.
                                                ReportProgress("Retrieving " + ReportName + " information for " + "All web applications", 0)
                                                statusShown = True
                                            End If
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB", "Table Updation", ex.Message)
                                        Finally
                                            ' Finally clears the table on success and on failure
                                            ' alike, so a row that failed to save is not resent
                                            ' with the next one.
                                            _reportTable.Rows.Clear()
                                        End Try
                                        WebApp = Nothing
                                    End If
                                End If
                            Next
                        End If
                    Next
                    AltUrlCollMgr = Nothing
                End If
                Farm = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes authentication settings either for every content web application followed by Central
    ''' Administration, or only for the web application at _targetUrl, depending on _scopeMode.
    ''' </summary>
    Private Sub WriteAuthenticationProviders()
        ' With On Error and Resume Next, any error is logged by ErrorHandler and execution
        ' continues at the statement after the failing one, so one bad web application does not
        ' stop the rest.
        On Error GoTo ErrorHandler

        Dim WebApp As SPWebApplication
        If _scopeMode = 1 Then
            ReportProgress("Connecting to SharePoint...", 0)
            Dim webApplications As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
            If Not webApplications Is Nothing Then
                Dim PercentageComplete As Integer
                For Each WebApp In webApplications
                    If Not WebApp Is Nothing Then
                        ' Cancellation returns straight away and skips Central Administration as
                        ' well.
                        If ShouldCancel() Then
                            Return
                        Else

                            _processedCount += 1

                            ' _totalCount is not set in this branch, so this keeps the divisor of
                            ' the percentage at least 1. For example, 3 processed of 4 gives 75.
                            If _totalCount = 0 Then
                                _totalCount = 1
                            End If
                            WriteAuthenticationProviderSettings(WebApp)

                            PercentageComplete = CInt(_processedCount / _totalCount * 100)

                            ' The marquee is switched off after each web application, but only
                            ' when marquee text has been set.
                            If Not String.IsNullOrEmpty(_marqueeText) Then
                                StatusUpdateSource.OnTaskRunnerMarquee(False)
                            End If

                        End If
                    End If
                Next
                WebApp = Nothing

                ' Central Administration is handled after the content web applications and does
                ' not add to _processedCount.
                WebApp = SPAdministrationWebApplication.Local
                If Not WebApp Is Nothing Then
                    WriteAuthenticationProviderSettings(WebApp)
                End If
                WebApp = Nothing

                webApplications = Nothing
            End If
        Else
            WebApp = Nothing
            ' Lookup resolves the web application that serves _targetUrl. When it finds none,
            ' nothing is written and no error is logged here.
            WebApp = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not WebApp Is Nothing Then
                _totalCount = 1
                _processedCount = 0

                WriteAuthenticationProviderSettings(WebApp)
            End If

        End If
        WebApp = Nothing


        Exit Sub
' The web application's name is added to the log entry only when one is assigned at the time of
' the error.
ErrorHandler:
        If Not WebApp Is Nothing Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetAuthenticationProvidersInformation()", Err.Number & vbTab & Err.Description & vbTab & WebApp.Name)
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetAuthenticationProvidersInformation()", Err.Number & vbTab & Err.Description)
        End If

        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per IIS-extended zone of the web application, with the zone name and its
    ''' anonymous, authentication, client integration, Kerberos and basic-authentication settings.
    ''' </summary>
    Private Sub WriteAuthenticationProviderSettings(ByRef WebApp As SPWebApplication)
        Try
            ' These are the integer values of the five SPUrlZone members, from Default (0) to
            ' Extranet (4).
            Dim VarZones() As Integer = {0, 1, 2, 3, 4}
            Dim SPIisObj As SPIisSettings = Nothing
            Dim statusShown As Boolean = False
            If Not WebApp Is Nothing AndAlso Not VarZones Is Nothing Then
                For Each Zone As Integer In VarZones
                    Try
                        ' A zone the web application is not extended to makes the indexer throw or
                        ' return Nothing, and either way that zone produces no row.
                        SPIisObj = WebApp.IisSettings(CType(Zone, SPUrlZone))
                    Catch ex As Exception
                        Continue For
                    End Try

                    If Not SPIisObj Is Nothing Then
                        Dim AARow As DataRow = _reportTable.NewRow()
                        Try
                            If WebApp.IsAdministrationWebApplication Then
                                Dim AdminZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
                                Dim AAMUri As Uri = WebApp.GetResponseUri(AdminZone)
                                AARow("Web Application") = CommonFunctions2.GetCentralAdminName2(AAMUri.ToString())
                            Else
                                AARow("Web Application") = WebApp.Name
                            End If
                        Catch ex As Exception
                            AARow("Web Application") = ""
                        End Try


                        Try
                            ' The labels follow the SPUrlZone order, so zone 2, for example, is
                            ' written as "Internet".
                            Select Case Zone
                                Case 0
                                    AARow("Zone") = "Default"
                                Case 1
                                    AARow("Zone") = "Intranet"
                                Case 2
                                    AARow("Zone") = "Internet"
                                Case 3
                                    AARow("Zone") = "Custom"
                                Case 4
                                    AARow("Zone") = "Extranet"
                            End Select
                        Catch ex As Exception
                            AARow("Zone") = ""
                        End Try

                        Try
                            If SPIisObj.AllowAnonymous = True Then
                                AARow("Allow Anonymous") = "Yes"
                            Else
                                AARow("Allow Anonymous") = "No"
                            End If
                        Catch ex As Exception
                            AARow("Allow Anonymous") = ""
                        End Try
                        Try
                            AARow("Authentication Mode") = SPIisObj.AuthenticationMode.ToString()
                        Catch ex As Exception
                            AARow("Authentication Mode") = ""
                        End Try

                        Try
                            ' IIf returns an Object and evaluates both branches, and any exception
                            ' from reading the property leaves the cell empty.
                            AARow("Allow Client Object Model Requires Use RemoteAPIs Permission") = IIf(SPIisObj.ClientObjectModelRequiresUseRemoteAPIsPermission, "Yes", "No")
                        Catch ex As Exception
                            AARow("Allow Client Object Model Requires Use RemoteAPIs Permission") = ""
                        End Try
                        Try
                            If SPIisObj.AllowAnonymous = True Then
                                AARow("Allow Anonymous") = "Yes"
                            Else
                                AARow("Allow Anonymous") = "No"
                            End If
                        Catch ex As Exception
                            AARow("Allow Anonymous") = ""
                        End Try

                        Try
                            If SPIisObj.AllowAnonymous = True Then
                                AARow("Allow Anonymous") = "Yes"
                            Else
                                AARow("Allow Anonymous") = "No"
                            End If
                        Catch ex As Exception
                            AARow("Allow Anonymous") = ""
                        End Try


                        Try
                            If SPIisObj.EnableClientIntegration = True Then
                                AARow("Enable Client Integration") = "Yes"
                            Else
                                AARow("Enable Client Integration") = "No"
                            End If
                        Catch ex As Exception
                            AARow("Enable Client Integration") = ""
                        End Try

                        Try
                            If SPIisObj.DisableKerberos = True Then
                                AARow("Disable Kerberos") = "Yes"
                            Else
                                AARow("Disable Kerberos") = "No"
                            End If
                        Catch ex As Exception
                            AARow("Disable Kerberos") = ""
                        End Try

                        Try
                            If SPIisObj.UseBasicAuthentication = True Then
                                AARow("Allow Use Basic Authentication") = "Yes"
                            Else
                                AARow("Allow Use Basic Authentication") = "No"
                            End If
                        Catch ex As Exception
                            AARow("Allow Use Basic Authentication") = ""
                        End Try

                        ' As in the other writers, the single row is saved at once and the table
                        ' is emptied whether or not the save succeeds.
                        Try
                            _reportTable.Rows.Add(AARow)
                            AARow = Nothing

                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                            If statusShown = False Then
                                ReportProgress("Retrieving " + ReportName + " information for '" + WebApp.Name + "'", 0)
                                statusShown = True
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAuthenticationProviderSettingsInformationIntoDB()", "Table Upadtion", ex.Message)
                            _reportTable.Rows.Clear()
                        End Try
                    End If
                Next

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAuthenticationProviderSettingsInformationIntoDB()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a summary for each content web application and then Central Administration by passing
    ''' each one to the one-argument WriteWebApplicationSummary overload, updating the shared
    ''' progress counters as it goes.
    ''' </summary>
    Private Sub WriteWebApplicationSummary()
        On Error GoTo ErrorHandler

        ReportProgress("Connecting to SharePoint...", 0)
        Dim WebApp As SPWebApplication
        Dim webApplications As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        ' The total counts only the content web applications. Central Administration, written
        ' after the loop, is not part of it and does not raise _processedCount.
        _totalCount = webApplications.Count
        _processedCount = 0
        If Not webApplications Is Nothing Then
            For Each WebApp In webApplications
                ' Cancelling returns before Central Administration is written.
                If ShouldCancel() Then
                    Return
                Else
                    If _totalCount = 0 Then
                        _totalCount = 1
                    End If
                    _processedCount += 1
                    WriteWebApplicationSummary(WebApp)
                    If Not String.IsNullOrEmpty(_marqueeText) Then
                        StatusUpdateSource.OnTaskRunnerMarquee(False)
                    End If
                End If
            Next
            webApplications = Nothing
            WebApp = Nothing

            ' Unlike in WriteAuthenticationProviders, there is no Nothing check here. An error in
            ' the overload is logged by ErrorHandler and execution resumes.
            WebApp = SPAdministrationWebApplication.Local
            WriteWebApplicationSummary(WebApp)

            WebApp = Nothing
        End If

        Exit Sub
' Errors are logged with the web application's name when one is assigned, and Resume Next
' continues with the following statement, so the loop goes on to the next web application.
ErrorHandler:
        If Not WebApp Is Nothing Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & WebApp.Name)
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSummaryInformation()", Err.Number & vbTab & Err.Description)
        End If
        Resume Next
    End Sub

End Class
