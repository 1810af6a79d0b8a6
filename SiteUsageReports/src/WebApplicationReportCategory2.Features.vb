' Gathers SharePoint farm data for a usage report: the features activated on each site collection
' with their activation dependencies, the blocked file extensions of each web application, and the
' administrators of a site collection. When _scopeMode is 1 the code walks every content web
' application and then Central Administration; otherwise it works only on the web application
' found at _targetUrl. Each row is built in the shared _reportTable, saved at once through
' _reportAdapter.Update, and then cleared from the table. Progress text goes through
' ReportProgress, and ShouldCancel is polled between items. OnProcessStart attaches the status
' updater around a synchronous CollectReportData call.
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Collections.ObjectModel

Partial Public Class WebApplicationReportCategory2
   Implements IPermissionReporter

#Region "Variables"

#End Region

#Region "Get WebApplication Site Collection Features Information"

   Private Sub CollectFeatureData()

      Dim percentComplete As Integer
      Dim Site As SPSite = Nothing
      Dim SiteCollection As SPSiteCollection
      Dim webApp As SPWebApplication = Nothing
      Dim webApps As SPWebApplicationCollection
      ' The zone comes from the target URL and is used here only to turn a web application into a
      ' response URI for log messages.
      Dim SPZone As SPUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
      ReportProgress("Connecting to SharePoint...", 0)
      ' Mode 1 covers the whole farm: every content web application first, then the Central
      ' Administration web application in a separate pass below.
      If _scopeMode = 1 Then
         Try
            webApps = SPWebService.ContentService.WebApplications
            If webApps IsNot Nothing Then
               ' The extra one counts the Central Administration pass that follows the loop. For
               ' example, 3 content web applications give _totalCount = 4.
               _totalCount = webApps.Count + 1
               _processedCount = 0
               ' The shared permission error flag is reset before any site is checked, so only
               ' problems found in this run are reflected.
               Common.GUserPermissionError = False
               Try
                  For Each webApp In webApps

                     If ShouldCancel() Then
                        Exit Sub
                     End If

                     If webApp IsNot Nothing Then

                        _processedCount += 1
                        If _totalCount = 0 Then
                           _totalCount = 1
                        End If
                        SiteCollection = webApp.Sites
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                           StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If

                        ' The division is done in floating point and rounded when stored in the
                        ' Integer. For example, the first of 4 gives (1 / 4) * 100 = 25.
                        percentComplete = (_processedCount / _totalCount) * 100
                        If SiteCollection IsNot Nothing Then
                           Try
                              ' Each site is disposed in the Finally block, even when the
                              ' permission check or the feature write throws for that site.
                              For Each Site In SiteCollection
                                 Try
                                    If ShouldCancel() Then
                                       Exit Sub
                                    End If
                                    ' The root web is opened only for the permission check and is
                                    ' disposed before the features are read from the site itself.
                                    Using rootWeb As SPWeb = Site.OpenWeb
                                       Me.CheckWebPermissions(rootWeb, webApp, True)
                                    End Using
                                    If Site IsNot Nothing Then
                                       WriteSiteFeatures(webApp, Site)
                                    End If
                                 Finally
                                    If Site IsNot Nothing Then
                                       Site.Dispose()
                                    End If
                                 End Try
                              Next
                           Catch ex As Exception
                              ' An exception that escapes one site ends the loop for the remaining
                              ' sites of this web application. The outer loop then moves on to the
                              ' next web application.
                              ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get site in site collection", ex.Message + vbTab + Site.Url)
                           End Try
                           SiteCollection = Nothing
                        End If
                     End If
                  Next
               Catch ex As Exception
                  ' An exception at this level stops the remaining content web applications. The
                  ' Central Administration pass below still runs because it has its own Try block.
                  ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get webapplication in webapplication collection", ex.Message + vbTab + webApp.GetResponseUri(SPZone).ToString)
               End Try
               webApps = Nothing
            End If
         Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()", ex.Message + vbTab + If(webApp IsNot Nothing, webApp.GetResponseUri(SPZone).ToString, ""))
         End Try
         webApp = Nothing
         ' Releases any site reference left over from the content pass before Site is reused for
         ' Central Administration.
         If Site IsNot Nothing Then
            Site.Close()
            Site.Dispose()
            Site = Nothing
         End If
         Try
            ' Central Administration is not part of the content service's web application
            ' collection, so it is fetched and reported on its own.
            webApp = SPAdministrationWebApplication.Local
            SiteCollection = webApp.Sites
            If SiteCollection IsNot Nothing Then
               Try
                  For Each Site In SiteCollection


                     ' Cancelling here returns at once, so the cleanup after this loop does not
                     ' run.
                     If ShouldCancel() Then
                        Exit Sub
                     End If

                     If Site IsNot Nothing Then

                        Using rootWeb As SPWeb = Site.OpenWeb
                           Me.CheckWebPermissions(rootWeb, webApp, True)
                        End Using
                        WriteSiteFeatures(webApp, Site)
                        Site.Dispose()
                     End If
                  Next
               Catch ex As Exception
                  ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get each site central admin", ex.Message + vbTab + webApp.GetResponseUri(SPZone).ToString)
               End Try
            End If
         Catch ex As Exception
            ' webApp is already set when Sites or the loop fails, so the log line can include its
            ' URI.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()-get central admin", ex.Message + vbTab + webApp.GetResponseUri(SPZone).ToString)
         End Try
         webApp = Nothing
         SiteCollection = Nothing
         If Site IsNot Nothing Then
            Site.Close()
            Site.Dispose()
            Site = Nothing
         End If
      Else
         ' Single web application mode: the target URL must resolve through
         ' SPWebApplication.Lookup, or the outer Catch logs the URL and nothing is collected.
         Common.GUserPermissionError = False
         Try
            webApp = SPWebApplication.Lookup(New Uri(Me._targetUrl))
            SiteCollection = webApp.Sites
            Try
               For Each Site In SiteCollection
                  Try
                     Using rootWeb As SPWeb = Site.OpenWeb
                        Me.CheckWebPermissions(rootWeb, webApp, True)
                     End Using
                     ' The cancel check comes after the permission check. Exit For, rather than
                     ' Exit Sub, lets the Finally dispose the current site and the cleanup below
                     ' run.
                     If ShouldCancel() Then
                        Exit For
                     End If

                     ' In this mode the count rises once per site collection rather than once per
                     ' web application. _totalCount is not reset here, so it keeps whatever value
                     ' it already had, with 1 as the floor.
                     _processedCount += 1
                     If _totalCount = 0 Then
                        _totalCount = 1
                     End If

                     WriteSiteFeatures(webApp, Site)
                  Finally
                     Site.Dispose()
                  End Try
               Next
            Catch ex As Exception
               ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()- for connected webapplication, get site in site collection", ex.Message + vbTab + Site.Url)
            End Try
         Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeaturesInformation()- for connected webapplication", ex.Message + vbTab + Me._targetUrl)
         End Try
         webApp = Nothing
         SiteCollection = Nothing
         If Site IsNot Nothing Then
            Site.Close()
            Site.Dispose()
            Site = Nothing
         End If
      End If
   End Sub

#End Region

#Region "Get Web Application Site Collection Features"

   ''' <summary>
   ''' Resolves a display name for the web application and the site URL, then hands the site's
   ''' feature collection to WriteFeaturesIntoTable. Nothing is written when webApp is Nothing.
   ''' </summary>
   Private Sub WriteSiteFeatures(ByVal webApp As SPWebApplication, ByVal site As SPSite)
      If webApp IsNot Nothing Then

         Dim webApplication As String = ""
         Dim siteUrl As String = ""
         Dim SPZone As SPUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
         Try
            ' Central Administration gets its name from GetCentralAdminName2 applied to its
            ' response URI. Other web applications use their Name property.
            If webApp.IsAdministrationWebApplication Then
               webApplication = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(SPZone).ToString)
            Else
               webApplication = webApp.Name
            End If
         Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeatures()-get webapplication name", ex.Message + vbTab + webApp.GetResponseUri(SPZone).ToString)
         End Try

         Try
            siteUrl = site.Url
         Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeatures()-get site url", ex.Message)
         End Try


         Dim features As SPFeatureCollection
         Try
            features = site.Features
            WriteFeaturesIntoTable(features, webApplication, siteUrl)
         Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionFeatures()", ex.Message + vbTab + webApp.Name)
         End Try
         features = Nothing

      End If
   End Sub

#End Region

#Region "get features"

   ''' <summary>
   ''' Writes one row per activation dependency of each feature, or one row with no dependency
   ''' column when the feature has none. For example, a feature with two dependencies yields two
   ''' rows that differ only in Action Dependency Feature. Titles and descriptions are localised to
   ''' the SharePoint locale.
   ''' </summary>
   Private Sub WriteFeaturesIntoTable(ByVal features As Microsoft.SharePoint.SPFeatureCollection, ByRef webApplication As String, Optional ByVal siteUrl As String = "")

      Dim _LCID As Integer
      ' Without a locale ID no culture can be built for GetTitle and GetDescription. In that case
      ' the whole collection is skipped and a single log entry is written.
      If CommonFunctions2.GetSharePointLocaleId(_LCID) Then
         Dim sharePointCulture As New CultureInfo(_LCID)

         Dim ActionDependency As SPFeatureDependency
         Dim ActionDependencies As SPFeatureDependencyCollection
         Dim feature As SPFeature
         Dim featureDefinition As Microsoft.SharePoint.Administration.SPFeatureDefinition

         ' Ensures the progress message is shown only once per call, that is once per site
         ' collection, however many rows it writes.
         Dim statusReported As Boolean = False
         Try 'foreach started
            For Each feature In features
               Try
                  featureDefinition = feature.Definition
                  Try
                     ' If the definition is missing or throws, the Catch at the end of this block
                     ' logs it and only this feature is skipped; the loop carries on with the next
                     ' feature.
                     If feature.Definition.ActivationDependencies.Count > 0 Then

                        ActionDependencies = featureDefinition.ActivationDependencies
                        If ActionDependencies IsNot Nothing Then
                           For Each ActionDependency In ActionDependencies
                              Try

                                 Dim fdr As DataRow = _reportTable.NewRow()
                                 fdr.Item("Web Application") = webApplication
                                 ' An empty siteUrl, the default, leaves the Site URL column
                                 ' untouched.
                                 If siteUrl <> "" Then
                                    fdr.Item("Site URL") = siteUrl
                                 End If

                                 fdr.Item("Feature Name") = feature.Definition.GetTitle(sharePointCulture)
                                 fdr.Item("Feature Folder Name") = feature.Definition.DisplayName
                                 fdr.Item("Description") = feature.Definition.GetDescription(sharePointCulture)
                                 Try
                                    ' The dependency is resolved by feature ID through the farm's
                                    ' feature definitions. If that lookup fails, it is logged and
                                    ' the row is still saved without this column.
                                    fdr.Item("Action Dependency Feature") = feature.Definition.Farm.FeatureDefinitions(ActionDependency.FeatureId).DisplayName
                                 Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                 End Try
                                 fdr.Item("Hidden") = feature.Definition.Hidden.ToString
                                 fdr.Item("Scope") = feature.FeatureDefinitionScope.ToString()
                                 fdr.Item("Version") = feature.Version.Major & "." & feature.Version.Minor

                                 _reportTable.Rows.Add(fdr)
                                 fdr = Nothing
                                 ' Each row is sent to the database at once. Rows.Clear then
                                 ' removes it without marking it Deleted, so the next Update sends
                                 ' only the next new row.
                                 _reportAdapter.Update(_reportTable)
                                 _reportTable.Rows.Clear()
                                 If statusReported = False Then
                                    ReportProgress("Retrieving " + ReportName + " information for '" + webApplication + "'", 0)
                                    statusReported = True
                                 End If
                              Catch ex As Exception
                                 ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                 ' Clearing after a failure stops a half-filled or unsaved row
                                 ' from being inserted along with the next one.
                                 _reportTable.Rows.Clear()

                              End Try
                           Next
                        End If
                        ActionDependencies = Nothing
                        Continue For
                     Else
                        ' No activation dependencies: the same columns as above, minus Action
                        ' Dependency Feature.
                        Try
                           Dim fdr As DataRow = _reportTable.NewRow()
                           fdr.Item("Web Application") = webApplication
                           If siteUrl <> "" Then
                              fdr.Item("Site URL") = siteUrl
                           End If

                           fdr.Item("Feature Name") = feature.Definition.GetTitle(sharePointCulture)
                           fdr.Item("Feature Folder Name") = feature.Definition.DisplayName
                           fdr.Item("Description") = feature.Definition.GetDescription(sharePointCulture)
                           fdr.Item("Hidden") = feature.Definition.Hidden.ToString
                           fdr.Item("Scope") = feature.FeatureDefinitionScope.ToString()
                           fdr.Item("Version") = feature.Version.Major & "." & feature.Version.Minor

                           _reportTable.Rows.Add(fdr)
                           fdr = Nothing
                           _reportAdapter.Update(_reportTable)
                           _reportTable.Rows.Clear()
                           If statusReported = False Then
                              ReportProgress("Retrieving " + ReportName + " information for '" + webApplication + "'", 0)
                              statusReported = True
                           End If
                        Catch ex As Exception
                           ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- add feature details into DB ", ex.Message)
                           _reportTable.Rows.Clear()

                        End Try
                     End If
                  Catch ex As Exception
                     ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- get actionDependencies", ex.Message)
                  End Try
               Catch ex As Exception
                  ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- get featureDefinition", ex.Message)
               End Try
            Next
         Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()", ex.Message)
         End Try
      Else
         ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()", "Unable to get SharePoint locale id")
      End If
   End Sub

#End Region

#Region "Get WebApplication Page Visits Information"

   ''' <summary>
   ''' Writes blocked file extensions for every content web application and then Central
   ''' Administration, or only for the target web application, depending on _scopeMode.
   ''' </summary>
   Public Sub CollectWebApplications()

      ' With Resume Next in the handler, any failing statement is logged and skipped, and
      ' execution carries on with the statement after it, not the next web application.
      On Error GoTo GetWebApplicationPageVisitsInformation_Error
      Dim webApp As SPWebApplication
      Dim webApps As SPWebApplicationCollection
      Dim SPZone As SPUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
      ReportProgress("Connecting to SharePoint...", 0)
      If _scopeMode = 1 Then
         webApps = SPWebService.ContentService.WebApplications
         ' The extra one counts the Central Administration call after the loop, which is why
         ' _processedCount is raised once more there.
         _totalCount = webApps.Count + 1
         _processedCount = 0
         If webApps IsNot Nothing Then

            For Each webApp In webApps
               If webApp IsNot Nothing Then
                  If ShouldCancel() Then
                     Exit Sub
                  End If
                  _processedCount += 1
                  If _totalCount = 0 Then
                     _totalCount = 1
                  End If
                  If Not String.IsNullOrEmpty(_marqueeText) Then
                     StatusUpdateSource.OnTaskRunnerMarquee(False)
                  End If

                  WriteBlockedFileTypes(webApp)
               End If
            Next
            webApp = Nothing
            webApp = SPAdministrationWebApplication.Local
            _processedCount += 1
            WriteBlockedFileTypes(webApp)
            webApps = Nothing
         End If
      Else
         webApp = SPWebApplication.Lookup(New Uri(Me._targetUrl))
         ' Only the one web application is counted in this mode.
         _totalCount = 1
         _processedCount = 0
         WriteBlockedFileTypes(webApp)
      End If
      webApp = Nothing
      Exit Sub
GetWebApplicationPageVisitsInformation_Error:
      ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageVisitsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(webApp IsNot Nothing, webApp.GetResponseUri(SPZone).ToString, ""))
      Resume Next
   End Sub

#End Region

#Region "Write Blocked File Types Information Into DB"

   ''' <summary>
   ''' Saves one row per blocked extension of the web application. The blockedfileTypes variable
   ''' holds the web application's display name, resolved as in WriteSiteFeatures, and fills the Web
   ''' Application column.
   ''' </summary>
   Private Sub WriteBlockedFileTypes(ByRef webApp As SPWebApplication)


      Dim extensions As New Collection(Of String)
      Dim blockedfileTypes As String = ""
      Dim SPZone As SPUrlZone = CommonFunctions.FindUrlZone(Me._targetUrl)
      Try
         If webApp.IsAdministrationWebApplication Then
            blockedfileTypes = CommonFunctions2.GetCentralAdminName2(webApp.GetResponseUri(SPZone).ToString)
         Else
            blockedfileTypes = webApp.Name
         End If

         extensions = webApp.BlockedFileExtensions
         Dim statusReported As Boolean = False
         ' A web application with no blocked extensions adds no rows and shows no progress
         ' message.
         If extensions IsNot Nothing AndAlso extensions.Count > 0 Then
            For Each extension As String In extensions
               Dim tdr As DataRow = _reportTable.NewRow()
               tdr.Item("Web Application") = blockedfileTypes
               tdr.Item("Blocked File Types") = extension

               _reportTable.Rows.Add(tdr)
               ' As with features, each row is saved at once and the table is cleared, so the
               ' table holds only the row being written.
               _reportAdapter.Update(_reportTable)
               tdr = Nothing
               _reportTable.Rows.Clear()
               If statusReported = False Then
                  ' The progress text uses webApp.Name even for Central Administration, whose
                  ' stored name comes from GetCentralAdminName2.
                  ReportProgress("Retrieving " + ReportName + " information for '" + webApp.Name + "'", 0)
                  statusReported = True
               End If
            Next
         End If

      Catch ex As Exception
         ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteBlockedFileTypesInformationIntoDB()", ex.Message + vbTab + webApp.GetResponseUri(SPZone).ToString)
      Finally
         extensions = Nothing
      End Try
   End Sub

#End Region

#Region "Get Site Collection Admin Users"

   ''' <summary>
   ''' Fills four index-aligned arrays: index 0 is the owner labelled Primary, index 1 is the
   ''' secondary contact labelled Secondary, and each further site admin from the root web's
   ''' SiteUsers is labelled Others. UserTypes holds display names, not types.
   ''' </summary>
   Private Sub CollectSiteAdmins(ByRef Site As SPSite, ByRef SiteCollectionAdminsUsers() As String, ByRef UserTypes() As String, ByRef LoginNames() As String, ByRef Emails() As String)
      ' With Resume Next, a failing statement is only logged. For example, if SecondaryContact is
      ' Nothing, reading its Name fails and execution continues, so SecondaryAdminUser and
      ' UserTypes(1) stay "".
      On Error GoTo GetSiteCollectionAdminUsers_Error

      Dim i As Long
      Dim OtherUser As String = "Others"
      Dim UserDisplayName As String = ""
      Dim userLoginName As String = ""
      Dim email As String = ""
      Dim PrimaryAdminUser As String = ""
      Dim SecondaryAdminUser As String = ""

      Dim RootWeb As SPWeb = Nothing
      Dim oSPUser As SPUser
      oSPUser = Nothing
      i = 0
      ' ReDim Preserve keeps any entries the caller passed beyond the sizes set here only until
      ' the arrays are resized. Indexes 0 and 1 are always overwritten.
      ReDim Preserve SiteCollectionAdminsUsers(0)
      SiteCollectionAdminsUsers(0) = "Primary"

      ReDim Preserve UserTypes(0)
      UserTypes(0) = ""
      PrimaryAdminUser = Site.Owner.Name
      UserTypes(0) = PrimaryAdminUser

      ReDim Preserve LoginNames(0)
      LoginNames(0) = ""
      LoginNames(0) = Site.Owner.LoginName

      ReDim Preserve Emails(0)
      Emails(0) = ""

      Emails(0) = Site.Owner.Email

      ReDim Preserve SiteCollectionAdminsUsers(1)
      SiteCollectionAdminsUsers(1) = "Secondary"

      ReDim Preserve UserTypes(1)
      UserTypes(1) = ""
      SecondaryAdminUser = Site.SecondaryContact.Name

      UserTypes(1) = SecondaryAdminUser

      ReDim Preserve LoginNames(1)
      LoginNames(1) = ""
      LoginNames(1) = Site.SecondaryContact.LoginName

      ReDim Preserve Emails(1)
      Emails(1) = ""
      Emails(1) = Site.SecondaryContact.Email

      ' Extra admins start at index 2, right after the Primary and Secondary entries.
      i = UBound(SiteCollectionAdminsUsers) + 1
      RootWeb = Site.OpenWeb()

      If RootWeb IsNot Nothing Then
         For Each oSPUser In RootWeb.SiteUsers
            OtherUser = "Others"
            UserDisplayName = ""
            userLoginName = ""
            email = ""
            If oSPUser IsNot Nothing Then
               If oSPUser.IsSiteAdmin Then
                  UserDisplayName = oSPUser.Name
                  userLoginName = oSPUser.LoginName
                  email = oSPUser.Email
                  ' Users are matched to the owner or secondary contact by display name, and
                  ' matching users are not added again. For example, admins A, B and C with A as
                  ' owner give Primary A, Secondary S, Others B and Others C, four entries in all.
                  If PrimaryAdminUser <> "" And UserDisplayName = PrimaryAdminUser Then
                     OtherUser = "Primary"
                  ElseIf SecondaryAdminUser <> "" And UserDisplayName = SecondaryAdminUser Then
                     OtherUser = "Secondary"
                  Else
                     OtherUser = "Others"
                  End If

                  If OtherUser = "Others" Then
                     ' All four arrays grow together, so each index i describes the same user in
                     ' every array.
                     ReDim Preserve SiteCollectionAdminsUsers(i)
                     SiteCollectionAdminsUsers(i) = OtherUser
                     ReDim Preserve UserTypes(i)
                     UserTypes(i) = UserDisplayName
                     ReDim Preserve LoginNames(i)
                     LoginNames(i) = userLoginName
                     ReDim Preserve Emails(i)
                     Emails(i) = email
                     i += 1
                  End If
               End If
            End If

         Next
      End If

      If oSPUser IsNot Nothing Then
         oSPUser = Nothing
      End If
      ' The root web was opened with OpenWeb rather than a Using block, so it is closed and
      ' disposed here explicitly.
      If RootWeb IsNot Nothing Then
         RootWeb.Close()
         RootWeb.Dispose()
         RootWeb = Nothing
      End If


      Exit Sub

GetSiteCollectionAdminUsers_Error:
      ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSiteCollectionAdminUsers()", Err.Number & vbTab & Err.Description & vbTab & Site.Url)
      Resume Next
   End Sub

#End Region

#Region "Events"

   ''' <summary>
   ''' Marks the run as cancelled for the collectors that poll it, and turns off further cancel
   ''' requests while the cancellation takes effect.
   ''' </summary>
   Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessCancelEventArgs) Handles StatusUpdater.ProcessCancel
      Me.ReportProgress("Canceling...", 0)
      IsCanceled = True
      StatusUpdater.CanCancel = False
      e.Cancel = False
      ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")
   End Sub

   ''' <summary>
   ''' Data collection runs synchronously inside this handler. The universal updater is attached
   ''' under the process name beforehand and detached once CollectReportData returns.
   ''' </summary>
   Private Sub OnProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles StatusUpdater.ProcessStart
      UniversalUpdater.Attach(Me.StatusUpdater, e.ProcessName)
      StatusUpdater.CanCancel = True
      Me.CollectReportData()
      UniversalUpdater.Detach()
   End Sub


#End Region

End Class
