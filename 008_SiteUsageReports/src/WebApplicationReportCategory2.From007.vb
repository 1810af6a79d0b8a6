' Report writers brought across from 007 (WebApplicationReport.2.vb, .5.vb and
' WebApplicationReportCategory.4.vb), the other copy of this class, for the reports of the tree
' that this copy lacks: Managed Metadata Collection, Sandboxed Solutions, Resource Throttling
' Settings and the two SharePoint Designer Settings reports.
Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

    Private _rowCounts As New List(Of Integer)

    Private Sub ReportManagedMetadata()
        On Error GoTo ErrorHandler
        Dim oWeb As SPWeb = Nothing
        Dim urlZone As SPUrlZone
        Dim webapp As SPWebApplication = Nothing
        Dim webappColl As SPWebApplicationCollection

        urlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
        webappColl = SPWebService.ContentService.WebApplications

        ' With _scopeMode equal to 1, no metadata is reported.
        If Me._scopeMode <> 1 Then
            ' This trims the field itself, so later FindUrlZone calls in this run see the URL
            ' without the trailing slash.
            If _targetUrl.EndsWith("/") Then
                _targetUrl = _targetUrl.TrimEnd(New Char() {"/"c})
            End If

            webapp = SPWebApplication.Lookup(New Uri(_targetUrl))

            If Not webapp Is Nothing Then
                Dim siteColl As SPSiteCollection = webapp.Sites

                If Not siteColl Is Nothing Then
                    ' The progress total is the site count of this one web application, and the
                    ' processed count restarts at zero.
                    Me._totalCount = siteColl.Count
                    Me._processedCount = 0

                    For Each site As SPSite In siteColl
                        If ShouldCancel() Then
                            Exit For
                        End If

                        oWeb = site.OpenWeb

                        CheckWebPermissions(oWeb, webapp, True)

                        ''Collect Taxonomy Details
                        WriteManagedMetadataToDb(webapp, site)
                        ' Each SPSite from the enumeration is disposed before the next one is
                        ' read.
                        site.Dispose()
                    Next
                    siteColl = Nothing
                End If
            End If
        End If

        If Not oWeb Is Nothing Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetManagedMetadataInformation()", Err.Number & vbTab & Err.Description & vbTab & webapp.GetResponseUri(urlZone).ToString)
        Resume Next
    End Sub

    Private Sub WriteManagedMetadataToDb(ByVal parentWebApp As SPWebApplication, ByVal site As SPSite)
        On Error GoTo ErrorHandler
        Dim rowCount As Integer
        Dim s2DB As DataRow
        Dim tempArr As ArrayList

        ' Term stores are read through a session bound to this site collection, and the site's
        ' hidden taxonomy list is synchronised before any rows are written.
        Dim session As TaxonomySession = New TaxonomySession(site, True)
        Dim termStores As TermStoreCollection = session.TermStores
        Microsoft.SharePoint.Taxonomy.TaxonomySession.SyncHiddenList(site)

        ReportProgress("Retrieving details for '" & parentWebApp.Name & "'", 0)

        s2DB = _reportTable.NewRow
        tempArr = New System.Collections.ArrayList
        rowCount = 4

        ' With no term store, a single row holding only the web application name is written.
        If termStores.Count > 0 Then
            For Each store As TermStore In termStores
                If ShouldCancel() Then
                    Exit For
                End If

                Dim termStoreGroups As GroupCollection = store.Groups

                ' A store with no groups still gets a row (web application and store) that shows
                ' where its hierarchy stops. The group columns stay empty.
                If termStoreGroups.Count = 0 Then
                    tempArr.Add(parentWebApp.Name)
                    tempArr.Add(store.Name)

                    ' Values fill the columns by position: web application, store, group, term
                    ' set, term, then child terms. Columns past the array's length stay null. An
                    ' array longer than the table's column count makes Rows.Add throw.
                    _reportTable.Rows.Add(tempArr.ToArray)
                    If s2DB IsNot Nothing Then
                        s2DB = Nothing
                    End If
                    ' The rows are not cleared here, so the table keeps every taxonomy row. Update
                    ' only inserts rows still in the Added state.
                    _reportAdapter.Update(_reportTable)
                    tempArr.Clear()
                End If

                For Each termStoreGroup As Group In termStoreGroups
                    If ShouldCancel() Then
                        Exit For
                    End If

                    Dim termSetColl As TermSetCollection = termStoreGroup.TermSets

                    ' The same pattern as an empty store: the row ends at the group.
                    If termSetColl.Count = 0 Then
                        tempArr.Add(parentWebApp.Name)
                        tempArr.Add(store.Name)
                        tempArr.Add(termStoreGroup.Name)

                        _reportTable.Rows.Add(tempArr.ToArray)
                        If s2DB IsNot Nothing Then
                            s2DB = Nothing
                        End If
                        _reportAdapter.Update(_reportTable)
                        tempArr.Clear()
                    End If

                    For Each tstm As TermSet In termSetColl
                        Dim termColl As TermCollection = tstm.Terms

                        ' The row ends at the term set when it has no terms.
                        If termColl.Count = 0 Then
                            tempArr.Add(parentWebApp.Name)
                            tempArr.Add(store.Name)
                            tempArr.Add(termStoreGroup.Name)
                            tempArr.Add(tstm.Name)

                            _reportTable.Rows.Add(tempArr.ToArray)
                            tempArr.Clear()

                            If s2DB IsNot Nothing Then
                                s2DB = Nothing
                            End If

                            _reportAdapter.Update(_reportTable)
                        End If

                        For Each t As Term In termColl
                            tempArr.Add(parentWebApp.Name)
                            tempArr.Add(store.Name)
                            tempArr.Add(termStoreGroup.Name)
                            tempArr.Add(tstm.Name)
                            tempArr.Add(t.Name)

                            Dim c3 As TermCollection
                            c3 = t.Terms

                            ' The term's own row is written before its descendants, and the
                            ' descendants' rows repeat its full path as a prefix.
                            If c3.Count > 0 Then ''Have Children
                                If tempArr.Count > 0 Then
                                    _reportTable.Rows.Add(tempArr.ToArray)

                                    ' Records each term row's column count. A term path of five
                                    ' entries adds 5, its child 6, a grandchild 7.
                                    _rowCounts.Add(tempArr.Count)

                                    If s2DB IsNot Nothing Then
                                        s2DB = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                End If

                                WriteTermNameCollection(c3, s2DB, tempArr)
                                tempArr.Clear()
                            End If

                            ' For a term with children, tempArr was already cleared, so the Count
                            ' check stops a second row for the same term.
                            If c3.Count = 0 Then
                                If tempArr.Count > 0 Then
                                    _reportTable.Rows.Add(tempArr.ToArray)
                                    _rowCounts.Add(tempArr.Count)
                                    If s2DB IsNot Nothing Then
                                        s2DB = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                    tempArr.Clear()
                                End If
                            End If

                            rowCount += 1
                        Next
                    Next
                Next
            Next
        Else
            ''No TermStore
            tempArr.Add(parentWebApp.Name)
            _reportTable.Rows.Add(tempArr.ToArray)

            If s2DB IsNot Nothing Then
                s2DB = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            tempArr.Clear()
        End If

        ' Ascending sort, so the deepest path's column count ends up last.
        _rowCounts.Sort()
        Exit Sub
ErrorHandler:
        ' Logging is skipped only when the error number is zero and the description is "Resume
        ' without error.".
        If (Not (Err.Description = "Resume without error.") Or Not (Err.Number = 0)) Then
            Dim urlZone As SPUrlZone
            urlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteManagedMetadataInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & parentWebApp.GetResponseUri(urlZone).ToString)
        End If
        Resume Next
    End Sub


    Private Sub WriteTermNameCollection(ByVal tempTerm As TermCollection, Optional ByVal _drrow As DataRow = Nothing, Optional ByVal _taxonomyArr As ArrayList = Nothing)
        On Error GoTo ErrorHandler
        Dim tempArr As New ArrayList
        ' The caller's list is used directly, not a copy, so every recursion level appends to and
        ' trims the same path, and the caller sees the changes.
        tempArr = _taxonomyArr

        For Each t As Term In tempTerm
            tempArr.Add(t.Name)
            _reportTable.Rows.Add(tempArr.ToArray)
            _rowCounts.Add(tempArr.Count)
            If _drrow IsNot Nothing Then
                _drrow = Nothing
            End If
            _reportAdapter.Update(_reportTable)

            If t.TermsCount > 0 Then
                WriteTermNameCollection(t.Terms, _drrow, tempArr)
            End If
            ' Removes the name this iteration added, so the next sibling starts from the parent's
            ' path. Example: [.., Term, A] is written, A is removed, then [.., Term, B] is
            ' written.
            If tempArr.Count > 1 Then
                tempArr.RemoveAt(tempArr.Count - 1)
            End If
        Next
        Exit Sub
ErrorHandler:
        If (Not (Err.Description = "Resume without error.") Or Not (Err.Number = 0)) Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "getTermNameCollection()", Err.Number & vbTab & Err.Description)
        End If
        Resume Next
    End Sub



    Private Sub GetSandboxedSolutionsInformation()
        Dim sWebSite As SPWeb = Nothing
        Dim sSPSite As SPSite
        Dim sSPSiteCollection As SPSiteCollection
        Dim sWebApplication As SPWebApplication
        Dim bValue As Boolean
        ' On any failure the error is logged and Resume Next carries on with the following
        ' statement, so one unreadable web application or site does not stop the scan.
        On Error GoTo ErrHandler

        ' Scope 1 reads every content web application and then Central Administration. Any
        ' other scope reads only the web application that owns _targetUrl.
        If Me._scopeMode = 1 Then
            Dim sWebApplicationCollection = SPWebService.ContentService.WebApplications
            Pelvera.PELMEDOR.Common.GUserPermissionError = False

            ReportProgress("Connecting to SharePoint...", 0)
            If sWebApplicationCollection IsNot Nothing Then
                ' In scope 1 the progress total counts web applications. In the other scope it
                ' counts site collections.
                Me._totalCount = sWebApplicationCollection.Count
                Me._processedCount = 0
                Pelvera.PELMEDOR.Common.GUserPermissionError = False
                For Each sWebApplication In sWebApplicationCollection
                    If sWebApplication IsNot Nothing Then

                        ' Checked once per web application here, but once per site collection
                        ' in the single web application branch. True leaves the method
                        ' immediately.
                        If ShouldCancel() Then

                            Exit Sub
                        End If

                        sSPSiteCollection = sWebApplication.Sites
                        If sSPSiteCollection IsNot Nothing Then
                            For Each sSPSite In sSPSiteCollection
                                If sSPSite IsNot Nothing Then
                                    sWebSite = sSPSite.OpenWeb()
                                    ' bValue is reset to True for every site before
                                    ' CheckWebPermissions.
                                    ' WriteSandboxedSolutionsInformationIntoDB writes nothing
                                    ' for a site when it comes back False.
                                    bValue = True

                                    CheckWebPermissions(sWebSite, sWebApplication, bValue)
                                    WriteSandboxedSolutionsInformationIntoDB(sWebApplication, sSPSite, bValue)
                                    sSPSite.Dispose()
                                End If

                            Next
                            sSPSiteCollection = Nothing
                        End If
                    End If
                Next

                sWebApplication = Nothing
                sSPSiteCollection = Nothing
                sSPSite = Nothing


                ' The Central Administration web application is not part of
                ' ContentService.WebApplications, so it gets its own pass here.
                sWebApplication = SPAdministrationWebApplication.Local

                If sWebApplication IsNot Nothing Then
                    sSPSiteCollection = sWebApplication.Sites

                    If sSPSiteCollection IsNot Nothing Then
                        For Each sSPSite In sSPSiteCollection
                            If sSPSite IsNot Nothing Then
                                sWebSite = sSPSite.OpenWeb()
                                bValue = True

                                CheckWebPermissions(sWebSite, sWebApplication, bValue)
                                WriteSandboxedSolutionsInformationIntoDB(sWebApplication, sSPSite, bValue)
                                ' The marquee is switched off only when _marqueeText holds
                                ' text.
                                If String.IsNullOrEmpty(_marqueeText) = False Then StatusUpdateSource.OnTaskRunnerMarquee(False)
                                sSPSite.Dispose()

                            End If
                        Next

                        sSPSiteCollection = Nothing
                    End If


                End If
                sWebApplicationCollection = Nothing
            End If
        Else
            sWebApplication = SPWebApplication.Lookup(New Uri(Me._targetUrl))
            If sWebApplication IsNot Nothing Then
                sSPSiteCollection = sWebApplication.Sites
                If sSPSiteCollection IsNot Nothing Then
                    Me._totalCount = sSPSiteCollection.Count
                    Me._processedCount = 0
                    For Each sSPSite In sSPSiteCollection
                        If sSPSite IsNot Nothing Then
                            If ShouldCancel() Then

                                Exit Sub
                            End If
                            sWebSite = sSPSite.OpenWeb()
                            bValue = True

                            CheckWebPermissions(sWebSite, sWebApplication, bValue)
                            WriteSandboxedSolutionsInformationIntoDB(sWebApplication, sSPSite, bValue)


                        End If

                    Next
                    sSPSiteCollection = Nothing
                End If

            End If
        End If

        ' sWebSite holds the web from the most recent OpenWeb call.
        If sWebSite IsNot Nothing Then
            sWebSite.Close()
            sWebSite.Dispose()

            sWebSite = Nothing

        End If

        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSandBoxedSolutionsInformation", (Err.Number & vbTab & Err.Description))
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes one row per sandboxed solution of a site collection and posts the progress
    ''' message once, after the site's first row is stored. A site with no solutions, or with
    ''' bValue False, adds no rows and no message.
    ''' </summary>
    Private Sub WriteSandboxedSolutionsInformationIntoDB(ByRef sWebApplication As SPWebApplication, ByRef sSPSite As SPSite, ByVal bValue As Boolean)
        Dim bFoundFirstSiteLevelInSubWebSection As Boolean = False
        Dim sSandBoxedSolution As SPUserSolution
        Dim sSandBoxedSolutionsCollection As SPUserSolutionCollection
        Dim ddr As DataRow
        Dim sURlZone As SPUrlZone
        Try
            If sWebApplication IsNot Nothing And sSPSite IsNot Nothing Then
                If bValue Then
                    sSandBoxedSolutionsCollection = sSPSite.Solutions
                    If sSandBoxedSolutionsCollection IsNot Nothing Then
                        For Each sSandBoxedSolution In sSandBoxedSolutionsCollection
                            If sSandBoxedSolution IsNot Nothing Then


                                ddr = Me._reportTable.NewRow
                                Try
                                    ' For Central Administration the name is derived from its
                                    ' response URL in the zone found for _targetUrl, not from
                                    ' Name.
                                    If sWebApplication.IsAdministrationWebApplication Then
                                        sURlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
                                        ddr.Item("Web Application") = CommonFunctions2.GetCentralAdminName2(sWebApplication.GetResponseUri(sURlZone).ToString)
                                    Else
                                        ddr.Item("Web Application") = sWebApplication.Name
                                    End If

                                Catch ex As Exception
                                    ddr.Item("Web Application") = ""
                                End Try
                                Try
                                    ddr.Item("Site Collection URL") = sSPSite.Url.ToString
                                Catch ex As Exception
                                    ddr.Item("Site Collection URL") = ""
                                End Try
                                Try
                                    ddr.Item("Solution Name") = sSandBoxedSolution.Name.ToString
                                Catch ex As Exception
                                    ddr.Item("Solution Name") = ""
                                End Try

                                Try
                                    ddr.Item("Solution Id") = sSandBoxedSolution.SolutionId.ToString
                                Catch ex As Exception
                                    ddr.Item("Solution Id") = ""
                                End Try
                                Try
                                    ddr.Item("Solution Status") = sSandBoxedSolution.Status.ToString
                                Catch ex As Exception
                                    ddr.Item("Solution Status") = ""
                                End Try
                                Try
                                    ' Resource usage belongs to the site collection, so every
                                    ' solution row of one site repeats the same two totals.
                                    ddr.Item("Total Average Resource Usage(Last 14 days)") = sSPSite.AverageResourceUsage.ToString
                                Catch ex As Exception
                                    ddr.Item("Total Average Resource Usage(Last 14 days)") = ""
                                End Try

                                Try
                                    ddr.Item("Total Current Resource Usage(Today)") = sSPSite.CurrentResourceUsage
                                Catch ex As Exception
                                    ddr.Item("Total Current Resource Usage(Today)") = ""
                                End Try
                                Try

                                    Me._reportTable.Rows.Add(ddr)
                                    If Not ddr Is Nothing Then ddr = Nothing
                                    Me._reportAdapter.Update(Me._reportTable)
                                    Me._reportTable.Rows.Clear()
                                    If bFoundFirstSiteLevelInSubWebSection = False Then
                                        Me.ReportProgress("Retrieving " & Me.ReportName & " information for '" & sWebApplication.Name & "'", 0)
                                        bFoundFirstSiteLevelInSubWebSection = True
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteSandBoxedSolutionsInformationIntoDB", "Table Updation", ex.Message)
                                End Try

                            End If

                        Next
                        sSandBoxedSolutionsCollection = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteSandBoxedSolutionsInformationIntoDB", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always covers the whole farm, whatever _scopeMode is. Cancellation is checked before
    ''' each content web application, but not before Central Administration.
    ''' </summary>
    Private Sub ReportResourceThrottling()
        On Error GoTo ErrorHandler
        ReportProgress("Connecting to SharePoint...", 0)
        Dim gspwebapp As SPWebApplication
        Dim GSPWebApplicationCollection As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        If Not GSPWebApplicationCollection Is Nothing Then
            For Each gspwebapp In GSPWebApplicationCollection
                If ShouldCancel() Then Exit Sub
                WriteResourceThrottlingInfo(gspwebapp)
            Next
            gspwebapp = Nothing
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
    ''' <summary>
    ''' Writes exactly one row per web application. A Nothing argument writes nothing.
    ''' </summary>
    Private Sub WriteResourceThrottlingInfo(ByRef GspWebApp As SPWebApplication)
        On Error GoTo ErrorHandler
        If Not GspWebApp Is Nothing Then
            Dim GSkip As Boolean = False
            Dim GDataTableRow As DataRow

            GDataTableRow = _reportTable.NewRow()
            If GspWebApp.IsAdministrationWebApplication Then
                Dim GURLZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
                GDataTableRow("Web Application") = CommonFunctions2.GetCentralAdminName2(GspWebApp.GetResponseUri(GURLZone).ToString())
            Else
                GDataTableRow("Web Application") = GspWebApp.Name
            End If
            GDataTableRow("List View Threshold") = GspWebApp.MaxItemsPerThrottledOperation
            GDataTableRow("Object Model Override") = GspWebApp.AllowOMCodeOverrideThrottleSettings.ToString()
            GDataTableRow("List View Threshold for Auditors and Administrators") = GspWebApp.MaxItemsPerThrottledOperationOverride
            GDataTableRow("List View Lookup Threshold") = GspWebApp.MaxQueryLookupFields

            ' The hour, minute and duration columns are filled only while the unthrottled
            ' window is enabled. Otherwise they stay DBNull, and only "Disabled" is recorded.
            If GspWebApp.UnthrottledPrivilegedOperationWindowEnabled Then
                GDataTableRow("Daily Time Window for Large Queries") = "Enabled"
                GDataTableRow("Daily Unthrottled Operations Hour") = GspWebApp.DailyStartUnthrottledPrivilegedOperationsHour
                GDataTableRow("Daily Unthrottled Operations Minute") = GspWebApp.DailyStartUnthrottledPrivilegedOperationsMinute
                GDataTableRow("Daily Unthrottled Operations Duration") = GspWebApp.DailyUnthrottledPrivilegedOperationsDuration
            Else
                GDataTableRow("Daily Time Window for Large Queries") = "Disabled"
            End If
            GDataTableRow("Maximum Unique Permissions Per List") = GspWebApp.MaxUniquePermScopesPerList
            ' Only the whole days of the TimeSpan are stored. For example, 60 days and 12
            ' hours becomes 60.
            GDataTableRow("Change Log Retention Period") = GspWebApp.ChangeLogRetentionPeriod.Days
            _reportTable.Rows.Add(GDataTableRow)
            GDataTableRow = Nothing
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            ' GSkip is local and starts False, so this status update runs once for every row
            ' written here.
            If GSkip = False Then
                ReportProgress("Retrieving " & ReportName & " information for '" & GspWebApp.Name & "'", 0)
                GSkip = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationResourceThrottlingInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & GspWebApp.Name)
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs the Designer settings report for every content web application and then for Central
    ''' Administration, whatever _scopeMode is.
    ''' </summary>
    Private Sub ReportDesignerSettings()
        On Error GoTo ErrorHandler
        ReportProgress("Connecting to SharePoint...", 0)
        Dim gspwebapp As SPWebApplication
        Dim GSPWebApplicationCollection As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
        If Not GSPWebApplicationCollection Is Nothing Then
            For Each gspwebapp In GSPWebApplicationCollection
                If ShouldCancel() Then Exit Sub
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
    ''' Writes exactly one row of SharePoint Designer settings per web application. A Nothing
    ''' argument writes nothing.
    ''' </summary>
    Private Sub WriteDesignerSettingsInfo(ByRef GspWebApp As SPWebApplication)
        On Error GoTo ErrorHandler
        Dim GSkip As Boolean = False
        If Not GspWebApp Is Nothing Then
            Dim GDataTableRow As DataRow
            GDataTableRow = _reportTable.NewRow()
            If GspWebApp.IsAdministrationWebApplication Then
                Dim GURLZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
                GDataTableRow("Web Application") = CommonFunctions2.GetCentralAdminName2(GspWebApp.GetResponseUri(GURLZone).ToString())
            Else
                GDataTableRow("Web Application") = GspWebApp.Name
            End If
            GDataTableRow("Allow SharePoint Designer to be used in this Web Application") = IIf(GspWebApp.AllowDesigner.ToString(), "Yes", "No")
            GDataTableRow("Allow Site Collection Administrators to Detach Pages from the Site Template") = IIf(GspWebApp.AllowRevertFromTemplate.ToString(), "Yes", "No")
            GDataTableRow("Allow Site Collection Administrators to Customize Master Pages and Layout Pages") = IIf(GspWebApp.AllowMasterPageEditing.ToString(), "Yes", "No")
            GDataTableRow("Allow Site Collection Administrators to see the URL Structure of their Web Site") = IIf(GspWebApp.ShowURLStructure, "Yes", "No")
            _reportTable.Rows.Add(GDataTableRow)
            GDataTableRow = Nothing
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If GSkip = False Then
                ReportProgress("Retrieving " & ReportName & " information for '" & GspWebApp.Name & "'", 0)
                GSkip = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationResourceThrottlingInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & GspWebApp.Name)
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes one row of SharePoint Designer settings per site collection, across the farm or
    ''' within one web application depending on _scopeMode.
    ''' </summary>
    Private Sub ReportSiteCollectionDesignerSettings()
        On Error GoTo ErrorHandler
        Dim GUserError As Boolean
        Dim GSPSite As SPSite
        Dim GSPSiteCollection As SPSiteCollection
        Dim GSPWeb As SPWeb = Nothing
        Dim GSPWebApplication As SPWebApplication
        Dim GSPWebApplicationCollection As SPWebApplicationCollection
        Dim GURLZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
        If _scopeMode = 1 Then
            GSPWebApplicationCollection = SPWebService.ContentService.WebApplications
            Pelvera.PELMEDOR.Common.GUserPermissionError = False
            ReportProgress("Connecting to SharePoint...", 0)
            Pelvera.PELMEDOR.Common.GUserPermissionError = False
            If Not GSPWebApplicationCollection Is Nothing Then
                For Each GSPWebApplication In GSPWebApplicationCollection
                    If Not GSPWebApplication Is Nothing Then
                        If ShouldCancel() Then Exit Sub
                        GSPSiteCollection = GSPWebApplication.Sites
                        For Each GSPSite In GSPSiteCollection
                            If Not GSPSite Is Nothing Then
                                GSPWeb = GSPSite.OpenWeb()
                                ' Set to True before every site, so the result for one site
                                ' never carries over to the next. The row below is written
                                ' only when the flag passed on is True.
                                GUserError = True
                                CheckWebPermissions(GSPWeb, GSPWebApplication, GUserError)
                                WriteSiteCollectionSpdSettings(GSPWebApplication, GSPSite, GUserError)
                                ' While marquee text is set, the marquee is stopped after each
                                ' site collection.
                                If Not String.IsNullOrEmpty(_marqueeText) Then StatusUpdateSource.OnTaskRunnerMarquee(False)
                                ' Each SPSite produced by enumerating Sites is disposed once
                                ' its row has been handled.
                                GSPSite.Dispose()
                            End If
                        Next
                    End If
                Next
                GSPWebApplication = Nothing
                GSPSiteCollection = Nothing
                GSPSite = Nothing
                ' Central Administration site collections are handled after the content web
                ' applications, in the same way.
                GSPWebApplication = SPAdministrationWebApplication.Local
                GSPSiteCollection = GSPWebApplication.Sites
                For Each GSPSite In GSPSiteCollection
                    If Not GSPSite Is Nothing Then
                        GSPWeb = GSPSite.OpenWeb()
                        GUserError = True
                        CheckWebPermissions(GSPWeb, GSPWebApplication, GUserError)
                        WriteSiteCollectionSpdSettings(GSPWebApplication, GSPSite, GUserError)
                        If Not String.IsNullOrEmpty(_marqueeText) Then StatusUpdateSource.OnTaskRunnerMarquee(False)
                        GSPSite.Dispose()
                    End If
                Next
                GSPSiteCollection = Nothing
                GSPWebApplicationCollection = Nothing
            End If
        Else
            GSPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            GSPSiteCollection = GSPWebApplication.Sites
            For Each GSPSite In GSPSiteCollection
                ' In single-application mode cancellation is checked per site collection
                ' rather than per web application.
                If ShouldCancel() Then Exit Sub
                GSPWeb = GSPSite.OpenWeb()
                GUserError = True
                CheckWebPermissions(GSPWeb, GSPWebApplication, GUserError)
                WriteSiteCollectionSpdSettings(GSPWebApplication, GSPSite, GUserError)
            Next
            GSPSiteCollection = Nothing
        End If
        If Not GSPWeb Is Nothing Then
            GSPWeb.Close()
            GSPWeb.Dispose()
            GSPWeb = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationSiteCollectionAdministratorsInformation()", Err.Number & vbTab & Err.Description & vbTab & GSPWebApplication.GetResponseUri(GURLZone).ToString)
        Resume Next
    End Sub
    ''' <summary>
    ''' GEnd gates the write: when it is False, nothing is recorded for this site collection.
    ''' </summary>
    Private Sub WriteSiteCollectionSpdSettings(ByRef GSPWebApp As SPWebApplication, ByRef gspsite As SPSite, ByVal GEnd As Boolean)
        On Error GoTo ErrorHandler
        Dim GSkip As Boolean = False
        ' Both the web application and the site collection are required. With either one
        ' missing, no row is written.
        If Not GSPWebApp Is Nothing And Not gspsite Is Nothing Then
            If GEnd = True Then
                Dim GDataTableRow As DataRow
                GDataTableRow = _reportTable.NewRow()
                If GSPWebApp.IsAdministrationWebApplication Then
                    Dim GURLZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_targetUrl)
                    GDataTableRow("Web Application") = CommonFunctions2.GetCentralAdminName2(GSPWebApp.GetResponseUri(GURLZone).ToString())
                Else
                    GDataTableRow("Web Application") = GSPWebApp.Name
                End If
                ' Site collection rows are keyed by the full site URL, in addition to the web
                ' application name.
                GDataTableRow("Site Collection URL") = gspsite.Url
                GDataTableRow("Allow Site Owners and Designers to use SharePoint Designer in this Site Collection") = IIf(gspsite.AllowDesigner.ToString(), "Yes", "No")
                GDataTableRow("Allow Site Owners and Designers to Detach Pages from the Site Definition") = IIf(gspsite.AllowRevertFromTemplate.ToString(), "Yes", "No")
                GDataTableRow("Allow Site Owners and Designers to Customize Master Pages and Layout Pages") = IIf(gspsite.AllowMasterPageEditing.ToString(), "Yes", "No")
                GDataTableRow("Allow Site Owners and Designers to See the Hidden URL structure of their Web Site") = IIf(gspsite.ShowURLStructure, "Yes", "No")
                _reportTable.Rows.Add(GDataTableRow)
                GDataTableRow = Nothing
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If GSkip = False Then
                    ReportProgress("Retrieving " & ReportName & " information for '" & GSPWebApp.Name & "'", 0)
                    GSkip = True
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteSiteCollectionSPDSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & gspsite.Url)
        Resume Next
    End Sub

End Class
