' Writers moved out of WebApplicationReport.FarmFeatures.vb (Sandboxed Solutions). SiteUsageReports builds
' them into its WebApplicationReportCategory2; SiteReports' copy of the class is not built.
Partial Public Class WebApplicationReportCategory2

    ''' <summary>
    ''' Writes sandboxed-solution rows. When _reportScope is 1 it walks every site collection of
    ''' each content web application and then those of the central administration web application;
    ''' otherwise it walks only those of the web application looked up from _siteUrl. For each site
    ''' collection it opens a web, runs the permission check and hands the result to
    ''' WriteSandboxedSolutionsInformationIntoDB, which decides whether any rows are written.
    ''' </summary>
    Private Sub GetSandboxedSolutionsInformation()
        Dim sWebSite As SPWeb = Nothing
        Dim sSPSite As SPSite
        Dim sSPSiteCollection As SPSiteCollection
        Dim sWebApplication As SPWebApplication
        Dim hasPermission As Boolean
        ' The handler logs the error and resumes at the next statement, so one failing site
        ' collection does not stop the scan.
        On Error GoTo ErrHandler

        If Me._reportScope = 1 Then
            Dim sWebApplicationCollection = SPWebService.ContentService.WebApplications
            ' The shared permission-error flag is cleared before scanning starts.
            Pelvera.PELMEDOR.Common.GUserPermissionError = False

            UpdateStatus("Connecting to SharePoint...", 0)
            If sWebApplicationCollection IsNot Nothing Then
                ' In farm scope, progress is sized by the number of web applications; in the other
                ' branch it is sized by site collections.
                Me.ProgressTotal = sWebApplicationCollection.Count
                Me._processedSiteCount = 0
                Pelvera.PELMEDOR.Common.GUserPermissionError = False
                For Each sWebApplication In sWebApplicationCollection
                    If sWebApplication IsNot Nothing Then

                        ' Cancellation is checked once per web application here and once per site
                        ' collection in the single-application branch. Exit Sub returns at once
                        ' and skips the final web cleanup below.
                        If IsCancellationRequested() Then

                            Exit Sub
                        End If

                        sSPSiteCollection = sWebApplication.Sites
                        If sSPSiteCollection IsNot Nothing Then
                            For Each sSPSite In sSPSiteCollection
                                If sSPSite IsNot Nothing Then
                                    sWebSite = sSPSite.OpenWeb()
                                    ' hasPermission is reset to True for every site before
                                    ' CheckWebPermissions.
                                    ' WriteSandboxedSolutionsInformationIntoDB writes nothing
                                    ' for a site when it comes back False.
                                    hasPermission = True

                                    CheckWebPermissions(sWebSite, sWebApplication, hasPermission)
                                    WriteSandboxedSolutionsInformationIntoDB(sWebApplication, sSPSite, hasPermission)
                                    ' The site collection is disposed as soon as its rows have
                                    ' been written.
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


                ' The content service's collection does not include the central administration web
                ' application, so its site collections are scanned separately after the loop.
                sWebApplication = SPAdministrationWebApplication.Local

                If sWebApplication IsNot Nothing Then
                    sSPSiteCollection = sWebApplication.Sites

                    If sSPSiteCollection IsNot Nothing Then
                        For Each sSPSite In sSPSiteCollection
                            If sSPSite IsNot Nothing Then
                                sWebSite = sSPSite.OpenWeb()
                                hasPermission = True

                                CheckWebPermissions(sWebSite, sWebApplication, hasPermission)
                                WriteSandboxedSolutionsInformationIntoDB(sWebApplication, sSPSite, hasPermission)
                                ' Only this loop turns the marquee off, and only when marquee text
                                ' has been set.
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
            ' Unlike ReportManagedMetadata, this lookup uses _siteUrl as given, without trimming
            ' trailing slashes.
            sWebApplication = SPWebApplication.Lookup(New Uri(Me._siteUrl))
            If sWebApplication IsNot Nothing Then
                sSPSiteCollection = sWebApplication.Sites
                If sSPSiteCollection IsNot Nothing Then
                    Me.ProgressTotal = sSPSiteCollection.Count
                    Me._processedSiteCount = 0
                    For Each sSPSite In sSPSiteCollection
                        If sSPSite IsNot Nothing Then
                            If IsCancellationRequested() Then

                                Exit Sub
                            End If
                            sWebSite = sSPSite.OpenWeb()
                            hasPermission = True

                            CheckWebPermissions(sWebSite, sWebApplication, hasPermission)
                            WriteSandboxedSolutionsInformationIntoDB(sWebApplication, sSPSite, hasPermission)


                        End If

                    Next
                    sSPSiteCollection = Nothing
                End If

            End If
        End If

        ' Only the web still referenced after the scan is closed and disposed here.
        If sWebSite IsNot Nothing Then
            sWebSite.Close()
            sWebSite.Dispose()

            sWebSite = Nothing

        End If

        Exit Sub
ErrHandler:
        ' The error is logged with its number and description only; no URL is added.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSandBoxedSolutionsInformation", (Err.Number & vbTab & Err.Description))
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes one row per sandboxed solution of a site collection and posts the progress
    ''' message once, after the site's first row is stored. A site with no solutions, or with
    ''' hasPermission False, adds no rows and no message.
    ''' </summary>
    Private Sub WriteSandboxedSolutionsInformationIntoDB(ByRef sWebApplication As SPWebApplication, ByRef sSPSite As SPSite, ByVal hasPermission As Boolean)
        Dim bFoundFirstSiteLevelInSubWebSection As Boolean = False
        Dim sSandBoxedSolution As SPUserSolution
        Dim sSandBoxedSolutionsCollection As SPUserSolutionCollection
        Dim ddr As DataRow
        Dim sURlZone As SPUrlZone
        Try
            ' Both the web application and the site must be present; if either is missing, nothing
            ' is written and no error is raised.
            If sWebApplication IsNot Nothing And sSPSite IsNot Nothing Then
                If hasPermission Then
                    sSandBoxedSolutionsCollection = sSPSite.Solutions
                    If sSandBoxedSolutionsCollection IsNot Nothing Then
                        For Each sSandBoxedSolution In sSandBoxedSolutionsCollection
                            If sSandBoxedSolution IsNot Nothing Then


                                ' Each cell is filled in its own Try block, so a property that
                                ' throws leaves that column as an empty string and the row is
                                ' still written.
                                ddr = Me._reportTable.NewRow
                                Try
                                    ' The central administration web application is named through
                                    ' GetCentralAdminName2, using its response URL for the zone
                                    ' found from _siteUrl. Any other web application uses its
                                    ' Name.
                                    If sWebApplication.IsAdministrationWebApplication Then
                                        sURlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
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
                                    ' Both resource-usage columns come from the site collection,
                                    ' not the solution, so every solution row of one site repeats
                                    ' the same two values.
                                    ddr.Item("Total Average Resource Usage(Last 14 days)") = sSPSite.AverageResourceUsage.ToString
                                Catch ex As Exception
                                    ddr.Item("Total Average Resource Usage(Last 14 days)") = ""
                                End Try

                                Try
                                    ' This value is assigned without ToString, and the DataRow
                                    ' converts it to the column's type.
                                    ddr.Item("Total Current Resource Usage(Today)") = sSPSite.CurrentResourceUsage
                                Catch ex As Exception
                                    ddr.Item("Total Current Resource Usage(Today)") = ""
                                End Try
                                Try

                                    ' Add, Update and Rows.Clear run for each solution, so rows do
                                    ' not pile up in the table and Update does not send earlier
                                    ' rows again.
                                    Me._reportTable.Rows.Add(ddr)
                                    If Not ddr Is Nothing Then ddr = Nothing
                                    Me._reportAdapter.Update(Me._reportTable)
                                    Me._reportTable.Rows.Clear()
                                    If bFoundFirstSiteLevelInSubWebSection = False Then
                                        Me.UpdateStatus("Retrieving " & Me._reportName & " information for '" & sWebApplication.Name & "'", 0)
                                        bFoundFirstSiteLevelInSubWebSection = True
                                    End If
                                Catch ex As Exception
                                    ' When the add or the update fails, the table is cleared so
                                    ' the failed row is not sent again with the next solution's
                                    ' Update.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteSandBoxedSolutionsInformationIntoDB", "Table Updation", ex.Message)
                                    _reportTable.Rows.Clear()
                                End Try

                            End If

                        Next
                        sSandBoxedSolutionsCollection = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception outside the per-cell blocks, for example while reading Solutions, ends
            ' the remaining solutions of this site and is logged with its message.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteSandBoxedSolutionsInformationIntoDB", ex.Message)
        End Try
    End Sub
End Class
