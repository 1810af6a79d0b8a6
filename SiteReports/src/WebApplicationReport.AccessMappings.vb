' Writes SharePoint configuration into the report table, one row per item: alternate access
' mappings for web applications, farm mappings whose URLs match no web application, and the
' authentication settings of each web application zone. Each Load method chooses its web
' applications from _reportScope: either every farm web application plus Central Administration,
' or a single one found from _siteUrl. It then passes each web application to a Write method.
' Every Write method fills a DataRow from _reportTable, sends it with _reportAdapter.Update, and
' clears the table before the next row. It reports progress through PropertyChanged and logs
' failures through ErrorLog.ActiveErrorLogWriter rather than throwing.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR

Partial Public Class WebApplicationReport
	Implements IPermissionReporter

#Region "Variable Declarations"

#End Region

#Region "Class methods for Excel"

#Region "Workweb Level"

#Region "Alternate Access Mappings"

       ''' <summary>
       ''' Collects alternate access mappings for the chosen scope. Scope 1 runs WriteAlternateUrls
       ''' on each content web application, then once more on the local Central Administration
       ''' application. Any other scope resolves a single web application from _siteUrl.
       ''' </summary>
       Private Sub LoadAlternateAccessMappings()
           ' Any error in this method, including one thrown by New Uri on a malformed _siteUrl,
           ' jumps to Err_level. That handler has no Resume, so the first error ends the whole
           ' walk after it is logged.
           On Error GoTo Err_level

           Dim webApp As SPWebApplication
           ' A scope of 1 means farm-wide. Any other value falls to the Else branch and depends on
           ' _siteUrl holding an absolute URL.
           If (_reportScope = 1) Then
               PropertyChanged("Connecting to SharePoint...", 0)
               Dim webApplications As SPWebApplicationCollection

               webApplications = SPWebService.ContentService.WebApplications
               If Not webApplications Is Nothing Then
                   For Each webApp In webApplications
                       If Not webApp Is Nothing Then
                           ' The cancellation check runs only between content web applications. A
                           ' request that has already moved on to the Central Administration write
                           ' is not interrupted.
                           If TerminateRequest() Then Exit Sub
                           WriteAlternateUrls(webApp)
                       End If
                   Next
                   webApp = Nothing

                   ' Central Administration is written separately after the loop, so its mappings
                   ' appear last in the report.
                   webApp = SPAdministrationWebApplication.Local
                   If Not webApp Is Nothing Then
                       WriteAlternateUrls(webApp)
                   End If
                   webApp = Nothing
                   webApplications = Nothing

               End If
           Else
               'Processing Based on Url
               webApp = Nothing
               ' A URL that resolves to no web application leaves webApp as Nothing, and nothing
               ' is written. No error is raised for that case.
               webApp = SPWebApplication.Lookup(New Uri(_siteUrl))

               If Not webApp Is Nothing Then
                   WriteAlternateUrls(webApp)
               End If
           End If
           webApp = Nothing
           Exit Sub
' webApp still holds the application that was being processed when the error happened, so its name
' is added to the log entry. If the failure came before any application was assigned, the shorter
' entry is written instead.
Err_level:
           If Not webApp Is Nothing Then
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetAlternateAccessMappingsInformation()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)
           Else
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetAlternateAccessMappingsInformation()", Err.Number & vbTab & Err.Description)
           End If
       End Sub

       ''' <summary>
       ''' Turns every alternate URL of one web application into a row with four columns. Each
       ''' column is filled in its own Try, so a property that throws blanks only that column and
       ''' the row is still written. Any failure outside those inner blocks, such as reading
       ''' AlternateUrls, is logged and ends the method for this application.
       ''' </summary>
       Private Sub WriteAlternateUrls(ByRef Web_Application As SPWebApplication)
           Dim AlternateAccessMappingsCheck As Boolean
           Dim colSPAlternateUrl As SPAlternateUrlCollection
           Dim objSPAlternateUrl As SPAlternateUrl
           Dim Row As DataRow

           Try
               If Not Web_Application Is Nothing Then
                   colSPAlternateUrl = Web_Application.AlternateUrls
                   If Not colSPAlternateUrl Is Nothing Then
                       AlternateAccessMappingsCheck = False
                       ' For example, an application with Default and Internet mappings produces
                       ' two rows and two Update calls, but only one progress message.
                       For Each objSPAlternateUrl In colSPAlternateUrl
                           If Not objSPAlternateUrl Is Nothing Then
                               Row = _reportTable.NewRow()
                               Try

                                   ' Central Administration rows are named from the response URI
                                   ' of the zone found for _siteUrl, passed through
                                   ' GetCentralAdminName2. Other applications use their Name
                                   ' property. Any exception here leaves the column empty.
                                   If Web_Application.IsAdministrationWebApplication = True Then

                                       Dim webAppZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
                                       Row("Web Application") = CommonFunctions2.GetCentralAdminName2(Web_Application.GetResponseUri(webAppZone).ToString())
                                   Else
                                       Row("Web Application") = Web_Application.Name
                                   End If
                               Catch ex As Exception
                                   Row("Web Application") = ""
                               End Try

                               Try
                                   Row("Internal URL") = objSPAlternateUrl.Uri.ToString()
                               Catch ex As Exception
                                   Row("Internal URL") = ""
                               End Try

                               Try
                                   Row("URL Zone") = objSPAlternateUrl.UrlZone.ToString
                               Catch ex As Exception
                                   Row("URL Zone") = ""
                               End Try
                               Try
                                   Row("Public URL for Zone") = objSPAlternateUrl.IncomingUrl.ToString()
                               Catch ex As Exception
                                   Row("Public URL for Zone") = ""
                               End Try

                               Try
                                   ' Each row is added, sent by Update, then cleared, so the
                                   ' table holds at most one row and each Update inserts just
                                   ' that row. If Update throws, the row is logged and cleared
                                   ' in the handler, so the next Update does not send it again.
                                   _reportTable.Rows.Add(Row)
                                   If Not Row Is Nothing Then
                                       Row = Nothing
                                   End If
                                   _reportAdapter.Update(_reportTable)
                                   _reportTable.Rows.Clear()
                                   ' The progress message is posted once per web application,
                                   ' right after its first successful Update. If every Update
                                   ' fails, no message is posted for that application.
                                   If AlternateAccessMappingsCheck = False Then
                                       PropertyChanged("Retrieving " + _reportName + " information for '" + Web_Application.Name + "'", 0)
                                       AlternateAccessMappingsCheck = True
                                   End If
                               Catch ex As Exception
                                   ' The row has already been added to the table, so the handler
                                   ' must clear it. Otherwise the next Update would resend it
                                   ' together with the next row.
                                   Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsIntoDB", "Table Updation", ex.Message)
                                   _reportTable.Rows.Clear()
                               End Try

                           End If
                       Next
                       colSPAlternateUrl = Nothing
                   End If
               End If
           Catch ex As Exception
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsIntoDB", ex.Message)
           End Try
       End Sub

       ''' <summary>
       ''' Entry point for the external-resources report. It only forwards to
       ''' WriteExternalResources.
       ''' </summary>
       Private Sub ReportExternalResources()
           WriteExternalResources()
       End Sub

       ''' <summary>
       ''' Walks every alternate URL collection in the farm. It writes only the URLs for which
       ''' SPWebApplication.Lookup returns Nothing, meaning mappings that belong to no web
       ''' application. Each such row uses the collection's DisplayName as its web application name.
       ''' </summary>
       Private Sub WriteExternalResources()
           Dim mgr As SPAlternateUrlCollectionManager
           Dim alternateUrlCol As SPAlternateUrlCollection
           Dim altUrl As SPAlternateUrl
           Dim webApps As SPWebApplicationCollection = Nothing
           Dim waOnFarm As SPWebApplication = Nothing
           Dim strWADisplayName As String = ""
           Dim farm As SPFarm = Nothing
           Dim WebApplication As SPWebApplication
           Try
               ' If the local farm cannot be reached, the error is logged and farm stays Nothing.
               ' The rest of the method is then skipped and no rows are written.
               Try
                   farm = SPFarm.Local
               Catch ex As Exception
                   Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB", "Farm Error", ex.Message)
               End Try
               If Not farm Is Nothing Then
                   mgr = farm.AlternateUrlCollections
                   If Not mgr Is Nothing Then
                       For Each alternateUrlCol In mgr
                           If Not alternateUrlCol Is Nothing Then
                               strWADisplayName = alternateUrlCol.DisplayName
                               ' The flag is reset for each collection, so the progress message,
                               ' with percent 100, is posted once per collection that writes at
                               ' least one row.
                               Dim AlternateAccessMappingsCheck As Boolean = False
                               For Each altUrl In alternateUrlCol
                                   If Not altUrl Is Nothing Then
                                       ' Lookup and New Uri sit outside the inner Try blocks. An
                                       ' exception here reaches the outer Catch and stops the walk
                                       ' for all remaining collections, not only this URL.
                                       WebApplication = SPWebApplication.Lookup(New Uri(altUrl.Uri.ToString))
                                       ' A URL that maps to an existing web application is skipped
                                       ' here, because LoadAlternateAccessMappings already covers
                                       ' those.
                                       If WebApplication Is Nothing Then
                                           Dim Row As DataRow
                                           Row = _reportTable.NewRow()
                                           Try
                                               Row("Web Application") = strWADisplayName
                                           Catch ex As Exception
                                               Row("Web Application") = ""
                                           End Try
                                           Try
                                               Row("Internal URL") = altUrl.Uri.ToString
                                           Catch ex As Exception
                                               Row("Internal URL") = ""
                                           End Try
                                           Try
                                               Row("URL Zone") = altUrl.UrlZone.ToString
                                           Catch ex As Exception
                                               Row("URL Zone") = ""
                                           End Try
                                           Try
                                               Row("Public URL for Zone") = altUrl.IncomingUrl.ToString()
                                           Catch ex As Exception
                                               Row("Public URL for Zone") = ""
                                           End Try
                                           Try
                                               _reportTable.Rows.Add(Row)
                                               If Not Row Is Nothing Then
                                                   Row = Nothing
                                               End If
                                               _reportAdapter.Update(_reportTable)
                                               _reportTable.Rows.Clear()
                                               If AlternateAccessMappingsCheck = False Then
                                                   PropertyChanged("Retrieving " + _reportName + " information for All web applications", 100)
                                                   AlternateAccessMappingsCheck = True
                                               End If
                                           Catch ex As Exception
                                               ' The row is cleared after logging so that a failed
                                               ' insert is not sent again with the next row.
                                               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB", "Table Updation", ex.Message)
                                               _reportTable.Rows.Clear()
                                           End Try


                                       End If
                                   End If
                               Next
                               alternateUrlCol = Nothing
                           End If
                       Next
                       mgr = Nothing
                   End If
                   farm = Nothing
               End If
           Catch ex As Exception
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB", ex.Message)
           End Try
       End Sub

#End Region

#Region "Authentication Providers"

       ''' <summary>
       ''' Follows the same scope rules as LoadAlternateAccessMappings, but calls
       ''' WriteAuthenticationProviderSettings for each web application.
       ''' </summary>
       Private Sub LoadAuthenticationProviders()
           ' Unlike the mappings loader, this handler ends with Resume Next. After an error is
           ' logged, execution continues with the statement after the one that failed. For
           ' example, a malformed _siteUrl is logged, webApp stays Nothing, and the method returns
           ' without writing anything.
           On Error GoTo Err_level

           Dim webApp As SPWebApplication
           If (_reportScope = 1) Then
               PropertyChanged("Connecting to SharePoint...", 0)
               Dim webApplications As SPWebApplicationCollection

               webApplications = SPWebService.ContentService.WebApplications
               If Not webApplications Is Nothing Then
                   For Each webApp In webApplications
                       If Not webApp Is Nothing Then
                           ' Cancellation is checked only between content web applications. The
                           ' Central Administration write that follows the loop is not guarded.
                           If TerminateRequest() Then Exit Sub
                           WriteAuthenticationProviderSettings(webApp)
                       End If
                   Next
                   webApp = Nothing

                   webApp = SPAdministrationWebApplication.Local
                   If Not webApp Is Nothing Then
                       WriteAuthenticationProviderSettings(webApp)
                   End If
                   webApplications = Nothing
                   webApp = Nothing

               End If
           Else
               'Processing Based on Url
               webApp = Nothing
               webApp = SPWebApplication.Lookup(New Uri(_siteUrl))

               If Not webApp Is Nothing Then
                   WriteAuthenticationProviderSettings(webApp)
               End If
           End If
           webApp = Nothing
           Exit Sub
Err_level:
           If Not webApp Is Nothing Then
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetAuthenticationProvidersInformation()", Err.Number & vbTab & Err.Description & vbTab & webApp.Name)
           Else
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetAuthenticationProvidersInformation()", Err.Number & vbTab & Err.Description)
           End If
           Resume Next
       End Sub

       ''' <summary>
       ''' Writes one row per configured zone of a web application, holding its IIS authentication
       ''' settings. Boolean settings are stored as "Yes" or "No", and as an empty string when the
       ''' property throws. Rows go out one at a time with the same add, Update and clear cycle as
       ''' the mappings writer.
       ''' </summary>
       Private Sub WriteAuthenticationProviderSettings(ByRef Web_Application As SPWebApplication)
           Dim IIsWebServiceSettings As SPIisSettings
           Dim objColumnEnum As Integer
           Dim blnAddedSucessfully As Boolean
           Dim Row As DataRow

           ' The five zones are held as integers so that they can be matched against SPUrlZone
           ' values in the Select Case below. The array order fixes the order of the rows.
           Dim SPUrlZones() As Integer = {CInt(SPUrlZone.Default), CInt(SPUrlZone.Intranet), CInt(SPUrlZone.Internet), CInt(SPUrlZone.Custom), CInt(SPUrlZone.Extranet)}

           IIsWebServiceSettings = Nothing

           Try
               If Not (Web_Application Is Nothing) AndAlso Not (SPUrlZones Is Nothing) Then
                   For Each objColumnEnum In SPUrlZones
                       Try
                           ' IisSettings is keyed by zone. Reading a zone the application has not
                           ' been extended to throws, and Continue For skips that zone without a
                           ' row or a log entry.
                           IIsWebServiceSettings = Web_Application.IisSettings.Item(CType(objColumnEnum, SPUrlZone))
                       Catch ex As Exception
                           Continue For
                       End Try

                       ' The flag is reset for every zone, not once per application. For example,
                       ' an application with Default and Intranet settings yields two rows and two
                       ' progress messages.
                       blnAddedSucessfully = False

                       If Not IIsWebServiceSettings Is Nothing Then

                           Row = _reportTable.NewRow()


                           Try

                               ' Central Administration gets its display name from the response
                               ' URI of the zone found for _siteUrl. Any exception leaves the
                               ' column empty.
                               If Web_Application.IsAdministrationWebApplication = True Then

                                   Dim webAppZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
                                   Row("Web Application") = CommonFunctions2.GetCentralAdminName2(Web_Application.GetResponseUri(webAppZone).ToString())
                               Else
                                   Row("Web Application") = Web_Application.Name
                               End If
                           Catch ex As Exception
                               Row("Web Application") = ""
                           End Try
                           Try
                               ' Maps the integer zone back to a column label. Only the five
                               ' listed values occur, because the loop iterates the fixed array
                               ' above.
                               Select Case objColumnEnum
                                   Case SPUrlZone.Default
                                       Row("Zone") = "Default"
                                   Case SPUrlZone.Intranet
                                       Row("Zone") = "Intranet"
                                   Case SPUrlZone.Internet
                                       Row("Zone") = "Internet"
                                   Case SPUrlZone.Custom
                                       Row("Zone") = "Custom"
                                   Case SPUrlZone.Extranet
                                       Row("Zone") = "Extranet"
                               End Select
                           Catch ex As Exception
                               Row("Zone") = ""
                           End Try
                           Try
                               If IIsWebServiceSettings.AllowAnonymous Then
                                   Row("Allow Anonymous") = "Yes"
                               Else
                                   Row("Allow Anonymous") = "No"
                               End If
                           Catch ex As Exception
                               Row("Allow Anonymous") = ""
                           End Try

                           Try
                               Row("Authentication Mode") = IIsWebServiceSettings.AuthenticationMode.ToString
                           Catch ex As Exception
                               Row("Authentication Mode") = ""
                           End Try

                           Try
                               If IIsWebServiceSettings.ClientObjectModelRequiresUseRemoteAPIsPermission Then
                                   Row("Allow Client Object Model Requires Use RemoteAPIs Permission") = "Yes"
                               Else
                                   Row("Allow Client Object Model Requires Use RemoteAPIs Permission") = "No"
                               End If
                           Catch ex As Exception
                               Row("Allow Client Object Model Requires Use RemoteAPIs Permission") = ""
                           End Try

                           Try
                               If IIsWebServiceSettings.AllowAnonymous Then
                                   Row("Allow Anonymous") = "Yes"
                               Else
                                   Row("Allow Anonymous") = "No"
                               End If
                           Catch ex As Exception
                               Row("Allow Anonymous") = ""
                           End Try

                           Try
                               If IIsWebServiceSettings.AllowAnonymous Then
                                   Row("Allow Anonymous") = "Yes"
                               Else
                                   Row("Allow Anonymous") = "No"
                               End If
                           Catch ex As Exception
                               Row("Allow Anonymous") = ""
                           End Try

                           Try
                               If IIsWebServiceSettings.EnableClientIntegration Then
                                   Row("Enable Client Integration") = "Yes"
                               Else
                                   Row("Enable Client Integration") = "No"
                               End If
                           Catch ex As Exception
                               Row("Enable Client Integration") = ""
                           End Try

                           Try
                               If IIsWebServiceSettings.DisableKerberos Then
                                   Row("Disable Kerberos") = "Yes"
                               Else
                                   Row("Disable Kerberos") = "No"

                               End If
                           Catch ex As Exception
                               Row("Disable Kerberos") = ""
                           End Try

                           Try
                               If IIsWebServiceSettings.UseBasicAuthentication Then
                                   Row("Allow Use Basic Authentication") = "Yes"
                               Else
                                   Row("Allow Use Basic Authentication") = "No"
                               End If
                           Catch ex As Exception
                               Row("Allow Use Basic Authentication") = ""
                           End Try

                           Try
                               ' The row is sent by itself and then cleared, so each Update
                               ' inserts only this zone's row.
                               _reportTable.Rows.Add(Row)
                               If Not Row Is Nothing Then
                                   Row = Nothing
                               End If
                               _reportAdapter.Update(_reportTable)
                               _reportTable.Rows.Clear()
                               If blnAddedSucessfully = False Then
                                   PropertyChanged("Retrieving " + _reportName + " information for '" + Web_Application.Name + "'", 0)
                                   blnAddedSucessfully = True
                               End If
                           Catch ex As Exception
                               ' Clearing after a failed Update keeps the unsent row from being
                               ' inserted again with the next zone's row.
                               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAuthenticationProviderSettingsInformationIntoDB()", "Table Upadtion", ex.Message)
                               _reportTable.Rows.Clear()
                           End Try
                       End If
                   Next
               End If
           Catch ex As Exception
               ' Reached only when something outside the per-zone and per-column Try blocks fails.
               ' The error is logged, and any remaining zones for this application are not
               ' written.
               Call ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteAuthenticationProviderSettingsInformationIntoDB()", ex.Message)
           End Try
       End Sub

#End Region

#Region "Farm Features"

       ''' <summary>
       ''' Posts a farm-wide progress message at 0 percent before calling
       ''' WriteFarmFeaturesInformationIntoDB. That call does the actual reporting for this region.
       ''' </summary>
       Private Sub StartAllWebApplicationsReport()
           PropertyChanged("Retrieving " + _reportName + " information for All WebApplication", 0)
           WriteFarmFeaturesInformationIntoDB()
       End Sub

#End Region

#End Region

#End Region

   End Class
