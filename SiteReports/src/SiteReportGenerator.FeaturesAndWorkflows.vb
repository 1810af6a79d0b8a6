Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application


Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    'Variable declarations

    ''' <summary>
    ''' Walks the webs chosen by _reportScope and writes their features through
    ''' CollectWebFeatures.
    ''' </summary>
    Private Sub CollectFeatureReport()
        'get features from CollectWebFeatures() and insert it into DB.

        Call UpdateMarquee("Retrieving details for '" & _targetUrl & "'", 0)

        Dim oWeb As SPWeb = Nothing
        Dim oWebApp As Administration.SPWebApplication
        Dim arrWebs As SPWebCollection
        Dim oSite As SPSite
        Dim oSites As Administration.SPSiteCollection
        Dim ex As Exception

        If _reportScope = 1 Then
            Try

                'To get web application.
                oWebApp = Administration.SPWebApplication.Lookup(New Uri(_targetUrl)) 'getting the web appllication object from the given URL.

                If Not oWebApp Is Nothing Then

                    'To get site collection.
                    oSites = oWebApp.Sites

                    ' Reset only in this branch; the single web branch adds to whatever value
                    ' is left from before.
                    _processedCount = 0

                    If Not oSites Is Nothing Then

                        'Iterating each site in site collection.
                        Try
                            For Each oSite In oSites

                                'To get web collection.
                                arrWebs = oSite.AllWebs

                                If Not arrWebs Is Nothing Then

                                    'Iterating each web in web collection.
                                    Try
                                        For Each oWeb In arrWebs

                                            ' Cancel leaves the whole method at once, so no
                                            ' further webs or site collections are reported.
                                            If CheckCancelPress() Then
                                                Exit Sub
                                            End If

                                            CheckSitePermissions(oWeb)

                                            ' IIf evaluates both arguments, so Url is read even
                                            ' when the title is shown. An empty title falls back
                                            ' to the URL.
                                            Call UpdateMarquee("Retrieving " & _reportName & " information for '" & IIf(oWeb.Title.ToString <> "", oWeb.Title, oWeb.Url) & "'", 0)

                                            'To get the feature information from web and insert it into DB.
                                            ' The root web's rows walk the subwebs, so the other webs are not written here.
                                            If oWeb.IsRootWeb Then CollectWebFeatures(oWeb)

                                        Next
                                    Catch ex

                                        ' An error here ends the remaining webs of this site
                                        ' collection only; the outer loop continues with the
                                        ' next site collection.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesInformation()- get each web in web collection ", ex.Message)
                                    End Try


                                End If 'If Not arrWebs is Nothing

                                ' Each site collection from the web application's Sites is
                                ' disposed once its webs are done, also after a logged error
                                ' in its web loop.
                                oSite.Dispose()
                                arrWebs = Nothing
                            Next

                        Catch ex
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesInformation()- get each site in site collection ", ex.Message)

                        End Try
                        oSites = Nothing

                    End If 'If Not oSites Is Nothing

                    oWebApp = Nothing

                End If

            Catch ex
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesInformation()- Get site collection", ex.Message)

            End Try

        Else

            'open web
            Try
                ' OpenWeb opens the web the URL points to, which may be a subsite rather than
                ' the root web.
                oWeb = (New SPSite(_targetUrl)).OpenWeb

                CheckSitePermissions(oWeb)

                If _reportScope = 1 Then
                    EntryCount = 1
                Else
                    Try
                        ' Counts every web of the site collection, not only those under the
                        ' opened web, while just one web is counted as processed here.
                        EntryCount = oWeb.Site.AllWebs.Count
                    Catch ex
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesInformation()- get web count", ex.Message)
                    End Try
                End If

                ' If the count failed, EntryCount keeps its value from an earlier run. A value
                ' of zero or less is replaced by 1 of 1, which shows 100.
                If EntryCount > 0 Then

                    _processedCount = _processedCount + 1

                ElseIf EntryCount <= 0 Then
                    EntryCount = 1
                    _processedCount = 1
                End If

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    MarqueeRunner.OnTaskRunnerMarquee(False)
                End If

                ' The "/" operator divides as Double. With EntryCount 4 and _processedCount 1
                ' the progress shows 25. Forcing EntryCount to at least 1 above keeps this
                ' from dividing by zero.
                Call UpdateMarquee("Retrieving " & _reportName & " information for '" & IIf(oWeb.Title.ToString <> "", oWeb.Title, oWeb.Url) & "'", ((_processedCount / EntryCount) * 100))

                'To get the feature information from web and insert it into DB.
                CollectWebFeatures(oWeb)
            Catch ex
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesInformation()- Open web", ex.Message)
            End Try

            ' Runs after the Try, so the opened web is closed and disposed even when
            ' collecting its features failed.
            If Not (oWeb Is Nothing) Then
                oWeb.Close()
                oWeb.Dispose()
                oWeb = Nothing
            End If

        End If 'report option - 1

    End Sub

    ''' <summary>
    ''' Writes this web's features, then for scopes 1 and 2 recurses into the subwebs visible to
    ''' the current user.
    ''' </summary>
    Private Sub CollectWebFeatures(ByVal oWeb As SPWeb)
        'get all features from specified web and insert it into DB.
        If Not oWeb Is Nothing Then

            Dim oFeatureCol As SPFeatureCollection
            Dim subWebs As SPWebCollection
            Dim tempWeb As SPWeb = Nothing
            Dim siteUrl As String = ""
            Dim siteTitle As String = ""

            ' Url and Title are read in their own Try so that, if they fail, the features are
            ' still written with empty strings.
            Try
                siteUrl = oWeb.Url
                siteTitle = oWeb.Title
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()", ex.Message)
            End Try

            'To get features from web.
            Try
                oFeatureCol = oWeb.Features

                'Insert the feature information into DB
                WriteFeatureRows(oFeatureCol, siteUrl, siteTitle)

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()", ex.Message & vbTab & oWeb.Url)
            End Try

            If _reportScope = 2 Or _reportScope = 1 Then 'Current Option - SubSite or whole Site
                tempWeb = Nothing
                Try
                    'To get current web subwebs.
                    subWebs = oWeb.GetSubwebsForCurrentUser()

                    If Not (subWebs) Is Nothing Then
                        ' This Try wraps the whole loop, so an exception for one subweb ends
                        ' the walk over its remaining siblings. The parent web's rows are
                        ' already saved by then.
                        Try
                            For Each tempWeb In subWebs
                                CheckSitePermissions(tempWeb)

                                ' Exit Sub returns from this level of the recursion only; each
                                ' enclosing level stops at its own next CheckCancelPress.
                                If (CheckCancelPress()) Then
                                    Exit Sub
                                Else
                                    Call UpdateMarquee("Retrieving " & _reportName & " information for '" & IIf(tempWeb.Title.ToString <> "", tempWeb.Title, tempWeb.Url) & "'", 0)
                                End If
                                'To get the feature information from subweb and insert it into DB.
                                CollectWebFeatures(tempWeb)

                            Next
                        Catch ex As Exception 'ignore any web item error
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()-get each child web in web collection", ex.Message & vbTab & tempWeb.Url)
                        End Try
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()-get child webs", ex.Message)
                End Try

            End If 'If _reportScope = 2 or _reportScope = 1

        End If 'If Not oWeb Is Nothing


    End Sub

    ''' <summary>
    ''' Writes one row per activation dependency of each feature, or one row when a feature has
    ''' none. A feature with three dependencies gives three rows that differ only in "Action
    ''' Dependency Feature"; one with none leaves that column unset. siteUrl and siteTitle are
    ''' only read here.
    ''' </summary>
    Private Sub WriteFeatureRows(ByVal oFeaturesCol As SPFeatureCollection, ByRef siteUrl As String, ByRef siteTitle As String)
        'Get and insert according column header feature Information into DB.

        'Function to get the current site locale id
        Dim sLCID As Integer
        ' When the locale id cannot be obtained, none of this web's features are written and
        ' only a log entry is made.
        If (CommonFunctions2.GetSharePointLocaleId(sLCID)) Then

            ' Feature title and description are read in this culture, taken from the
            ' SharePoint locale id.
            Dim oCultureInfo As New Globalization.CultureInfo(sLCID)

            Try
                For Each oFeature As SPFeature In oFeaturesCol
                    Try
                        Dim oFeatureDefinition As Administration.SPFeatureDefinition = oFeature.Definition
                        Try
                            'verify the activation dependencies feature is exist or not
                            If (oFeature.Definition.ActivationDependencies.Count > 0) Then
                                Dim objFeatureDependencies As SPFeatureDependencyCollection = oFeatureDefinition.ActivationDependencies
                                If Not objFeatureDependencies Is Nothing Then
                                    For Each objFeatureDependency As SPFeatureDependency In objFeatureDependencies
                                        Try

                                            'Insert Feature dependency information into DB.
                                            Dim dataRowDependency As DataRow = _reportTable.NewRow
                                            dataRowDependency("Web Url") = siteUrl
                                            dataRowDependency("Web Title") = siteTitle
                                            dataRowDependency("Feature Name") = oFeature.Definition.GetTitle(oCultureInfo)
                                            dataRowDependency("Feature Folder Name") = oFeature.Definition.DisplayName
                                            dataRowDependency("Description") = oFeature.Definition.GetDescription(oCultureInfo)
                                            Try
                                                ' The dependency is looked up by its id in the
                                                ' farm's feature definitions. If that fails, the
                                                ' column stays empty and the row is still saved.
                                                dataRowDependency("Action Dependency Feature") = oFeature.Definition.Farm.FeatureDefinitions(objFeatureDependency.FeatureId).DisplayName
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                            End Try
                                            dataRowDependency("Hidden") = oFeature.Definition.Hidden.ToString
                                            dataRowDependency("Version") = oFeature.Version.Major & "." & oFeature.Version.Minor
                                            _reportTable.Rows.Add(dataRowDependency)

                                            If Not dataRowDependency Is Nothing Then
                                                dataRowDependency = Nothing
                                            End If

                                            'Update the DB.
                                            _reportAdapter.Update(_reportTable)
                                            ' Clear removes the saved row from the table rather
                                            ' than marking it deleted, so the next Update only
                                            ' inserts the new row and never issues a delete. The
                                            ' table holds at most one row at a time.
                                            _reportTable.Rows.Clear()

                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                        End Try
                                    Next 'actionDependency

                                End If 'Not objFeatureDependencies is nothing
                            Else
                                Try
                                    'Insert feature information into database if the feature does not contain activation dependency.
                                    Dim dataRow As DataRow = _reportTable.NewRow
                                    dataRow("Web Url") = siteUrl
                                    dataRow("Web Title") = siteTitle
                                    dataRow("Feature Name") = oFeature.Definition.GetTitle(oCultureInfo)
                                    dataRow("Feature Folder Name") = oFeature.Definition.DisplayName
                                    dataRow("Description") = oFeature.Definition.GetDescription(oCultureInfo)
                                    dataRow("Hidden") = oFeature.Definition.Hidden.ToString
                                    dataRow("Version") = oFeature.Version.Major & "." & oFeature.Version.Minor
                                    _reportTable.Rows.Add(dataRow)

                                    If Not dataRow Is Nothing Then
                                        dataRow = Nothing
                                    End If

                                    'Update the DB.
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()

                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- add feature details into DB", ex.Message)
                                End Try
                            End If 'featureDefinition.ActivationDependencies.count>0

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- get actionDependencies", ex.Message)
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- get featureDefinition", ex.Message)
                    End Try
                Next 'oFeature
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()", ex.Message)
            End Try
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()", "Unable to gel SharePoint locale id")
        End If 'locale id retrieved

    End Sub

    Private Sub CollectRegionalSettings()
        'To prepare the site regional settings
        On Error GoTo ProcessError

        Call UpdateMarquee("Retrieving details for '" & _targetUrl & "'", 0)

        Dim oWeb As SPWeb = Nothing
        Dim oWebApp As Administration.SPWebApplication
        Dim arrWebs As SPWebCollection
        Dim oSite As SPSite
        Dim oSites As Administration.SPSiteCollection

        If _reportScope = 1 Then
            'To get web application.
            oWebApp = Administration.SPWebApplication.Lookup(New Uri(_targetUrl)) 'getting the web appllication object from the given URL

            If Not oWebApp Is Nothing Then

                'to get sitecollection
                oSites = oWebApp.Sites

                'Iterating each sitecollection in site.
                For Each oSite In oSites

                    'to GET WEBCOLLECTION.
                    arrWebs = oSite.AllWebs

                    'Iterating each web in webcollection.
                    For Each oWeb In arrWebs

                        ' Exit For leaves only the loop over this site collection's webs. The
                        ' outer loop still opens and disposes each remaining site collection,
                        ' and this check stops each one at its first web.
                        If CheckCancelPress() Then
                            Exit For
                        End If

                        CheckSitePermissions(oWeb)

                        Call UpdateMarquee("Retrieving " & _reportName & " information for '" & IIf(oWeb.Title.ToString <> "", oWeb.Title, oWeb.Url) & "'", 0)

                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If oWeb.IsRootWeb Then WriteRegionalSettings(oWeb)
                    Next 'Get each web in web collection.

                    oSite.Dispose()
                    arrWebs = Nothing
                Next 'Get each site in site collection.

                oSites = Nothing

                oWebApp = Nothing

            End If 'Not owebApp IS NOTHING (Get web application.)

        Else 'Open web

            oWeb = (New SPSite(_targetUrl)).OpenWeb

            CheckSitePermissions(oWeb)


            ' Scope 3 shows no per-web message here. Since recursion needs scope 1 or 2, it
            ' reports only this web.
            If _reportScope <> 3 Then
                Call UpdateMarquee("Retrieving " & _reportName & " information for '" & IIf(oWeb.Title.ToString <> "", oWeb.Title, oWeb.Url) & "'", 0)
            End If

            WriteRegionalSettings(oWeb)

        End If 'If _reportScope = 1

        If Not (oWeb Is Nothing) Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If

        Exit Sub

ProcessError:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteRegionalSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(oWeb IsNot Nothing, oWeb.Url, _targetUrl))

        ' Because of Resume Next, each failing statement is logged on its own and execution
        ' continues with the statement after it. A failed OpenWeb therefore leads to further
        ' logged errors rather than an early exit.
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one regional settings row for this web if its URL passes the filter, then for
    ''' scopes 1 and 2 recurses into the subwebs visible to the current user.
    ''' </summary>
    Private Sub WriteRegionalSettings(ByVal oWeb As SPWeb)
        'Get and insert regional settings information into DB.
        On Error GoTo ProcessError


        If Not (oWeb Is Nothing) Then

            ' The URL filter gates only this web's own row. Its subwebs below are still
            ' visited even when this web is left out.
            If CommonFunctions2.IsValidUrl(oWeb.Url, _includeHidden, False, Nothing) Then
                'Create a RegionalSettingsInfo object and load the settings  information.
                Dim oSiteRegionalSetting As New RegionalSettingsInfo(oWeb)

                Dim canPrint As Boolean = False
                If Not oSiteRegionalSetting Is Nothing Then

                    'Insert the row values
                    Dim dataRow As DataRow = _reportTable.NewRow
                    dataRow("Web URL") = oWeb.Url
                    dataRow("Web Title") = oWeb.Title
                    dataRow("Locale") = oSiteRegionalSetting.LocaleName
                    dataRow("Time Zone") = oSiteRegionalSetting.TimeZoneName
                    dataRow("Calendar") = oSiteRegionalSetting.CalendarName
                    dataRow("Alternate Calendar") = oSiteRegionalSetting.AlternateCalendarName
                    dataRow("Work Days") = oSiteRegionalSetting.WorkDaysName
                    dataRow("First Day of Week") = oSiteRegionalSetting.LocaleFormatName
                    dataRow("First Week of Year") = oSiteRegionalSetting.CollationName
                    dataRow("Start Time") = oSiteRegionalSetting.WorkDayStartHour
                    dataRow("End Time") = oSiteRegionalSetting.WorkDayEndHour
                    dataRow("Time Format") = oSiteRegionalSetting.TimeFormat

                    'Add it to the data table
                    _reportTable.Rows.Add(dataRow)
                    'Save the updated data table
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()

                    If Not canPrint Then
                        Call UpdateMarquee("Retrieving " & _reportName & " information for '" & oWeb.Url & "'", 0)
                        canPrint = True
                    End If

                    If Not dataRow Is Nothing Then
                        dataRow = Nothing
                    End If
                    oSiteRegionalSetting = Nothing

                End If 'oSiteRegionalSettings nothing
            End If
            Dim subWebs As SPWebCollection
            Dim tempWeb As SPWeb


            If _reportScope = 2 Or _reportScope = 1 Then 'Current Option - SubSite or whole Site
                subWebs = oWeb.GetSubwebsForCurrentUser()

                'Iterating each subweb in webcollection.
                For Each tempWeb In subWebs
                    If CheckCancelPress() Then
                        Exit Sub
                    End If

                    CheckSitePermissions(tempWeb)

                    WriteRegionalSettings(tempWeb)
                Next

            End If
        End If

        Exit Sub

ProcessError:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteRegionalSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        ' A failing statement is logged and the rest of the method, including the walk over
        ' subwebs, still runs.
        Resume Next

    End Sub

    Private Sub CollectWorkflowReport()
        'To prepare the site workflow information
        On Error Resume Next
        ' Errors are logged with the open web's URL, or _targetUrl when no web is open, and
        ' execution resumes at the next statement.
        On Error GoTo ProcessError

        Call UpdateMarquee("Retrieving details for '" & _targetUrl & "'", 0)

        Dim oWeb As SPWeb = Nothing
        Dim oWebApp As Administration.SPWebApplication
        Dim arrWebs As SPWebCollection
        Dim oSite As SPSite
        Dim oSites As Administration.SPSiteCollection

        If _reportScope = 1 Then
            'To get web application.
            oWebApp = Administration.SPWebApplication.Lookup(New Uri(_targetUrl)) 'getting the web appllication object from the given URL

            If Not oWebApp Is Nothing Then

                EntryCount = CountSiteWebs(oWebApp)

                'To get site collection.
                oSites = oWebApp.Sites

                Call UpdateMarquee("Retrieving '" & _reportName & "' information...", 0)

                'Iterating each site in site collection.
                For Each oSite In oSites

                    'To get web collection.
                    arrWebs = oSite.AllWebs

                    'Iterating each web in web collection.
                    For Each oWeb In arrWebs

                        If CheckCancelPress() Then
                            Exit For
                        End If

                        CheckSitePermissions(oWeb)

                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If oWeb.IsRootWeb Then CollectWorkflows(oWeb)

                    Next 'get each web in web collection

                    oSite.Dispose()
                    arrWebs = Nothing

                Next 'get each sites in site collection


                oSites = Nothing
                oWebApp = Nothing
            End If 'Not owebApp IS NOTHING
        Else

            'open web
            oWeb = (New SPSite(_targetUrl)).OpenWeb

            CheckSitePermissions(oWeb)

            Call UpdateMarquee("Retrieving " & _reportName & " information...", 0)

            If _reportScope <> 3 Then
                Call UpdateMarquee("Retrieving " & _reportName & " information for '" & IIf(oWeb.Title.ToString <> "", oWeb.Title, oWeb.Url) & "'", 0)
            End If

            CollectWorkflows(oWeb)

        End If 'If _reportScope = 1

        If Not (oWeb Is Nothing) Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If

        Exit Sub

ProcessError:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteRegionalSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(oWeb IsNot Nothing, oWeb.Url, _targetUrl))

        Resume Next

    End Sub

End Class
