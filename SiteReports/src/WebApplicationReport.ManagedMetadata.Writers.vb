' Writers moved out of WebApplicationReport.EmailAndPaths.vb (Managed Metadata Collection). SiteUsageReports
' builds them into its WebApplicationReportCategory2; SiteReports' copy of the class is not built.
Partial Public Class WebApplicationReportCategory2

#Region "Managed Metadata"

    ''' <summary>
    ''' Collects taxonomy rows for each site collection of the web application resolved from
    ''' _siteUrl, and writes nothing when _reportScope is 1. For each site collection it opens a
    ''' web, runs the permission check, passes the site to WriteManagedMetadataToDb and then
    ''' disposes the site. The handler logs the error and resumes at the next statement, so a
    ''' failing call does not end the loop.
    ''' </summary>
    Private Sub ReportManagedMetadata()
        On Error GoTo ErrorHandler
        Dim oWeb As SPWeb = Nothing
        Dim urlZone As SPUrlZone
        Dim webapp As SPWebApplication = Nothing
        Dim webappColl As SPWebApplicationCollection

        urlZone = CommonFunctions.FindUrlZone(_siteUrl)
        webappColl = SPWebService.ContentService.WebApplications

        If Me._reportScope <> 1 Then
            ' TrimEnd removes every trailing slash, so a URL ending in "/" or "//" reaches Lookup
            ' without them.
            If _siteUrl.EndsWith("/") Then
                _siteUrl = _siteUrl.TrimEnd(New Char() {"/"c})
            End If

            webapp = SPWebApplication.Lookup(New Uri(_siteUrl))

            If Not webapp Is Nothing Then
                Dim siteColl As SPSiteCollection = webapp.Sites

                If Not siteColl Is Nothing Then
                    ' Progress is sized by the number of site collections in the web application,
                    ' and the counter starts at zero for this run.
                    Me.ProgressTotal = siteColl.Count
                    Me._processedSiteCount = 0

                    For Each site As SPSite In siteColl
                        ' Cancellation is checked once per site collection, so the site already
                        ' being written is finished before the loop exits.
                        If Me.IsCancelled = True Then
                            Exit For
                        End If

                        oWeb = site.OpenWeb

                        ' The permission check gets a literal True, and WriteManagedMetadataToDb
                        ' runs for every site collection whatever the check finds.
                        CheckWebPermissions(oWeb, webapp, True)

                        ''Collect Taxonomy Details
                        WriteManagedMetadataToDb(webapp, site)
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
        ' The log line holds the error number, the description and the web application's URL for
        ' the zone found at the start, separated by tabs.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetManagedMetadataInformation()", Err.Number & vbTab & Err.Description & vbTab & webapp.GetResponseUri(urlZone).ToString)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes the site's taxonomy as rows of names in column order: web application, term store,
    ''' group, term set, term, then child terms in the following columns. A level with nothing under
    ''' it still gets a row that stops at that level, so a group with no term sets writes three
    ''' values. Update runs right after each row is added, so rows reach the database one at a time.
    ''' </summary>
    Private Sub WriteManagedMetadataToDb(ByVal parentWebApp As SPWebApplication, ByVal site As SPSite)
        On Error GoTo ErrorHandler
        Dim rowCount As Integer
        Dim termRow As DataRow
        Dim tempArr As ArrayList

        Dim session As TaxonomySession = New TaxonomySession(site, True)
        Dim termStores As TermStoreCollection = session.TermStores
        Microsoft.SharePoint.Taxonomy.TaxonomySession.SyncHiddenList(site)

        UpdateStatus("Retrieving details for '" & parentWebApp.Name & "'", 0)

        termRow = _reportTable.NewRow
        tempArr = New System.Collections.ArrayList
        rowCount = 4

        ' With no term store at all, the site still yields one row that holds only the web
        ' application name.
        If termStores.Count > 0 Then
            For Each store As TermStore In termStores
                If Me.IsCancelled = True Then
                    Exit For
                End If

                Dim termStoreGroups As GroupCollection = store.Groups

                If termStoreGroups.Count = 0 Then
                    tempArr.Add(parentWebApp.Name)
                    tempArr.Add(store.Name)

                    ' Rows.Add with an object array fills columns from the first onward, and
                    ' columns past the array's length keep their default value.
                    _reportTable.Rows.Add(tempArr.ToArray)
                    If termRow IsNot Nothing Then
                        termRow = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    ' Clearing the list lets the next row start again from the web application
                    ' name.
                    tempArr.Clear()
                End If

                For Each termStoreGroup As Group In termStoreGroups
                    If Me.IsCancelled = True Then
                        Exit For
                    End If

                    Dim termSetColl As TermSetCollection = termStoreGroup.TermSets

                    If termSetColl.Count = 0 Then
                        tempArr.Add(parentWebApp.Name)
                        tempArr.Add(store.Name)
                        tempArr.Add(termStoreGroup.Name)

                        _reportTable.Rows.Add(tempArr.ToArray)
                        If termRow IsNot Nothing Then
                            termRow = Nothing
                        End If
                        _reportAdapter.Update(_reportTable)
                        tempArr.Clear()
                    End If

                    For Each currentTermSet As TermSet In termSetColl
                        Dim termColl As TermCollection = currentTermSet.Terms

                        If termColl.Count = 0 Then
                            tempArr.Add(parentWebApp.Name)
                            tempArr.Add(store.Name)
                            tempArr.Add(termStoreGroup.Name)
                            tempArr.Add(currentTermSet.Name)

                            _reportTable.Rows.Add(tempArr.ToArray)
                            tempArr.Clear()

                            If termRow IsNot Nothing Then
                                termRow = Nothing
                            End If

                            _reportAdapter.Update(_reportTable)
                        End If

                        ' Every top-level term starts from the same five-value prefix, and the
                        ' list is cleared after the term in whichever branch below runs.
                        For Each t As Term In termColl
                            tempArr.Add(parentWebApp.Name)
                            tempArr.Add(store.Name)
                            tempArr.Add(termStoreGroup.Name)
                            tempArr.Add(currentTermSet.Name)
                            tempArr.Add(t.Name)

                            Dim childTerms As TermCollection
                            childTerms = t.Terms

                            ' A term with children first writes its own five-value row, and then
                            ' WriteTermNameCollection extends the same list. For example, term A
                            ' with child B, which has child C, gives rows ending A, A-B and A-B-C,
                            ' of lengths 5, 6 and 7.
                            If childTerms.Count > 0 Then ''Have Children
                                If tempArr.Count > 0 Then
                                    _reportTable.Rows.Add(tempArr.ToArray)

                                    ' Each term row's length goes into _rowCounts, so it records
                                    ' the depth of every term row written.
                                    _rowCounts.Add(tempArr.Count)

                                    If termRow IsNot Nothing Then
                                        termRow = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                End If

                                WriteTermNameCollection(childTerms, termRow, tempArr)
                                tempArr.Clear()
                            End If

                            If childTerms.Count = 0 Then
                                If tempArr.Count > 0 Then
                                    _reportTable.Rows.Add(tempArr.ToArray)
                                    _rowCounts.Add(tempArr.Count)
                                    If termRow IsNot Nothing Then
                                        termRow = Nothing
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

            If termRow IsNot Nothing Then
                termRow = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            tempArr.Clear()
        End If

        ' After sorting, the deepest row length is last; the list is not cleared here, so it also
        ' keeps lengths from earlier sites.
        _rowCounts.Sort()
        Exit Sub
ErrorHandler:
        ' The error is logged unless its description is "Resume without error." with number 0; in
        ' both cases execution resumes at the next statement.
        If (Not (Err.Description = "Resume without error.") Or Not (Err.Number = 0)) Then
            Dim urlZone As SPUrlZone
            urlZone = CommonFunctions.FindUrlZone(_siteUrl)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteManagedMetadataInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & parentWebApp.GetResponseUri(urlZone).ToString)
        End If
        Resume Next
    End Sub


    ''' <summary>
    ''' Writes one row per term, depth first, using the caller's list as the prefix. For each term
    ''' it appends the name, writes the row, records the length, recurses into the children and then
    ''' removes the name, so the next sibling reuses the prefix. With a prefix of 5 and children B
    ''' and C, both rows hold 6 values and the list returns to 5.
    ''' </summary>
    Private Sub WriteTermNameCollection(ByVal tempTerm As TermCollection, Optional ByVal _drrow As DataRow = Nothing, Optional ByVal _taxonomyArr As ArrayList = Nothing)
        On Error GoTo ErrorHandler
        Dim tempArr As New ArrayList
        ' The new list is replaced at once by the caller's list, so every level of recursion
        ' changes the same ArrayList that the caller clears later.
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
            ' The last name is removed only while more than one value remains, so this step never
            ' empties the list.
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

#End Region
End Class
