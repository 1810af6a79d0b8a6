#Region "Imports"
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Globalization
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
#End Region

Partial Public Class WebApplicationReport
    Implements IPermissionReporter

#Region "Private Variables"
    Dim _isCanceled As Boolean
#End Region

#Region "Methods"

    ''' <summary>
    ''' Writes one row per activation dependency of each farm-scoped feature, repeating the
    ''' feature columns on each. A feature with no dependencies gets a single row without the
    ''' dependency column. Nothing is written if the locale id cannot be read.
    ''' </summary>
    Private Sub WriteFarmFeaturesInformationIntoDB()
        Dim lActivationDependencies As SPFeatureDependencyCollection
        Dim lActivationDependency As SPFeatureDependency
        Dim lSPFeature As SPFeature
        Dim lSPFeatureCollection As SPFeatureCollection
        Dim lLCID As Integer
        Dim lSPWebServiceCollection As SPWebServiceCollection = Nothing
        Dim ddr As DataRow
        Try

            'Getting web services collection
            Try
                ' A failure here is logged and leaves the collection Nothing, which skips the
                ' whole feature pass.
                lSPWebServiceCollection = New SPWebServiceCollection(SPFarm.Local)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "webServiceCollection Error", ex.Message)
            End Try
            If lSPWebServiceCollection IsNot Nothing Then
                'Getting LCID from Web services collection
                If CommonFunctions2.GetSharePointLocaleId(lLCID) Then
                    ' Titles and descriptions are read in the farm's SharePoint locale, not in
                    ' the culture of the running thread.
                    Dim lCulture As New CultureInfo(lLCID)
                    For Each service As SPWebService In lSPWebServiceCollection
                        If service IsNot Nothing Then
                            lSPFeatureCollection = service.Features
                            If lSPFeatureCollection IsNot Nothing Then
                                For Each lSPFeature In lSPFeatureCollection
                                    If lSPFeature IsNot Nothing Then
                                        If lSPFeature.Definition.Scope = SPFeatureScope.Farm Then

                                            ' Features with dependencies are handled in this
                                            ' branch. Features without them take the Else
                                            ' branch, which leaves "Action Dependency Feature"
                                            ' unset.
                                            If lSPFeature.Definition.ActivationDependencies.Count > 0 Then
                                                lActivationDependencies = lSPFeature.Definition.ActivationDependencies
                                                If lActivationDependencies IsNot Nothing Then
                                                    For Each lActivationDependency In lActivationDependencies
                                                        If lActivationDependency IsNot Nothing Then
                                                            ddr = Me._reportTable.NewRow

                                                            ' Each column has its own Try, so one unreadable
                                                            ' property blanks only that cell and the row is
                                                            ' still written.
                                                            Try
                                                                ddr.Item("Feature Name") = lSPFeature.Definition.GetTitle(lCulture)
                                                            Catch ex As Exception
                                                                ddr.Item("Feature Name") = ""
                                                            End Try

                                                            Try
                                                                ddr.Item("Feature Folder Name") = lSPFeature.Definition.DisplayName
                                                            Catch ex As Exception
                                                                ddr.Item("Feature Folder Name") = ""
                                                            End Try
                                                            Try
                                                                ddr.Item("Description") = lSPFeature.Definition.GetDescription(lCulture)
                                                            Catch ex As Exception
                                                                ddr.Item("Description") = ""
                                                            End Try
                                                            Try
                                                                ' The dependency is looked up by FeatureId in the
                                                                ' farm's feature definitions to report its folder
                                                                ' name. If the lookup fails, the cell is left empty.
                                                                ddr.Item("Action Dependency Feature") = lSPFeature.Definition.Farm.FeatureDefinitions(lActivationDependency.FeatureId).DisplayName
                                                            Catch ex As Exception
                                                                ddr.Item("Action Dependency Feature") = ""
                                                            End Try
                                                            Try
                                                                ddr.Item("Hidden") = lSPFeature.Definition.Hidden.ToString()
                                                            Catch ex As Exception
                                                                ddr.Item("Hidden") = ""
                                                            End Try
                                                            Try
                                                                ddr.Item("Version") = lSPFeature.Definition.Version.Major & "." & lSPFeature.Definition.Version.Minor
                                                            Catch ex As Exception
                                                                ddr.Item("Version") = ""
                                                            End Try
                                                            Try
                                                                ' The row is sent at once with Update, and the table
                                                                ' is emptied again after a successful Update, ready
                                                                ' for the next row.
                                                                Me._reportTable.Rows.Add(ddr)
                                                                If Not ddr Is Nothing Then ddr = Nothing
                                                                Me._reportAdapter.Update(Me._reportTable)
                                                                Me._reportTable.Rows.Clear()
                                                            Catch ex As Exception
                                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "Table Upadation", ex.Message)
                                                            End Try
                                                        End If
                                                    Next
                                                    lActivationDependencies = Nothing
                                                End If
                                            Else
                                                ddr = Me._reportTable.NewRow
                                                Try
                                                    ddr.Item("Feature Name") = lSPFeature.Definition.GetTitle(lCulture)
                                                Catch ex As Exception
                                                    ddr.Item("Feature Name") = ""
                                                End Try

                                                Try
                                                    ddr.Item("Feature Folder Name") = lSPFeature.Definition.DisplayName
                                                Catch ex As Exception
                                                    ddr.Item("Feature Folder Name") = ""
                                                End Try
                                                Try
                                                    ddr.Item("Description") = lSPFeature.Definition.GetDescription(lCulture)
                                                Catch ex As Exception
                                                    ddr.Item("Description") = ""
                                                End Try
                                                Try
                                                    ddr.Item("Hidden") = lSPFeature.Definition.Hidden.ToString()
                                                Catch ex As Exception
                                                    ddr.Item("Hidden") = ""
                                                End Try
                                                Try
                                                    ddr.Item("Version") = lSPFeature.Definition.Version.Major & "." & lSPFeature.Definition.Version.Minor
                                                Catch ex As Exception
                                                    ddr.Item("Version") = ""
                                                End Try
                                                Try
                                                    Me._reportTable.Rows.Add(ddr)
                                                    If Not ddr Is Nothing Then ddr = Nothing
                                                    Me._reportAdapter.Update(Me._reportTable)
                                                    Me._reportTable.Rows.Clear()
                                                Catch ex As Exception
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "Table Updation", ex.Message)
                                                End Try
                                            End If
                                        End If
                                    End If
                                Next
                                lSPFeatureCollection = Nothing
                            End If
                        End If
                        ' Exit For sits outside the Nothing check, so only the first entry of
                        ' the web service collection is ever read, even when that entry is
                        ' Nothing and yields no rows.
                        Exit For
                    Next
                End If
            End If
            lSPWebServiceCollection = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", ex.Message)
        End Try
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
        ' other scope reads only the web application that owns _siteUrl.
        If Me._reportScope = 1 Then
            Dim sWebApplicationCollection = SPWebService.ContentService.WebApplications
            Pelvera.PELMEDOR.Common.GUserPermissionError = False

            RtuK2("Connecting to SharePoint...", 0)
            If sWebApplicationCollection IsNot Nothing Then
                ' In scope 1 the progress total counts web applications. In the other scope it
                ' counts site collections.
                Me.ProgressTotal = sWebApplicationCollection.Count
                Me._processedSiteCount = 0
                Pelvera.PELMEDOR.Common.GUserPermissionError = False
                For Each sWebApplication In sWebApplicationCollection
                    If sWebApplication IsNot Nothing Then

                        ' Checked once per web application here, but once per site collection
                        ' in the single web application branch. True leaves the method
                        ' immediately.
                        If S10BD() Then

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
            sWebApplication = SPWebApplication.Lookup(New Uri(Me._siteUrl))
            If sWebApplication IsNot Nothing Then
                sSPSiteCollection = sWebApplication.Sites
                If sSPSiteCollection IsNot Nothing Then
                    Me.ProgressTotal = sSPSiteCollection.Count
                    Me._processedSiteCount = 0
                    For Each sSPSite In sSPSiteCollection
                        If sSPSite IsNot Nothing Then
                            If S10BD() Then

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
                                    ' response URL in the zone found for _siteUrl, not from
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
                                        Me.RtuK2("Retrieving " & Me._reportName & " information for '" & sWebApplication.Name & "'", 0)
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
    ''' Fills four parallel arrays in which one index is one administrator. Despite the
    ''' parameter names, the LoginNames array receives the type label ("Primary", "Secondary" or
    ''' "Others"), DisplayNames receives SPUser.Name and Name receives SPUser.LoginName. Slot 0
    ''' is always the owner, slot 1 the secondary contact, and further site admins start at
    ''' index 2.
    ''' </summary>
    Private Sub GetSiteCollectionAdminUsers2(ByRef sSPSite As SPSite, ByRef sSiteCollectionAdminUsersLoginNames() As String, _
                                            ByRef sSiteCollectionAdminUsersDisplayNames() As String, ByRef sSiteCollectionAdminUsersName() As String, _
                                            ByRef sSiteCollectionAdminUsersEmailAddress() As String)
        ' With Resume Next, each failing statement is logged and skipped rather than ending
        ' the method.
        On Error GoTo ErrHandler

        Dim i As Long
        Dim sSiteCollectionAdminUsers As SPUser
        Dim sRootWeb As SPWeb = Nothing
        Dim sTempAdminUserType As String
        sSiteCollectionAdminUsers = Nothing
        i = 0
        sTempAdminUserType = "Others"
        Dim sTempAdminUsersName As String = ""
        Dim sTempAdminUsersDisplayName As String = ""
        Dim sTempAdminUsersEmailAddress As String = ""
        Dim sPrimaryAdminUsersName As String = ""
        Dim sSecondaryAdminUsersName As String = ""


        ReDim Preserve sSiteCollectionAdminUsersLoginNames(0)
        sSiteCollectionAdminUsersLoginNames(0) = "Primary"
        ReDim Preserve sSiteCollectionAdminUsersDisplayNames(0)
        sSiteCollectionAdminUsersDisplayNames(0) = ""
        sPrimaryAdminUsersName = sSPSite.Owner.Name
        sSiteCollectionAdminUsersDisplayNames(0) = sPrimaryAdminUsersName
        ReDim Preserve sSiteCollectionAdminUsersName(0)
        sSiteCollectionAdminUsersName(0) = ""
        sSiteCollectionAdminUsersName(0) = sSPSite.Owner.LoginName
        ReDim Preserve sSiteCollectionAdminUsersEmailAddress(0)
        sSiteCollectionAdminUsersEmailAddress(0) = ""
        sSiteCollectionAdminUsersEmailAddress(0) = sSPSite.Owner.Email


        ' If SecondaryContact is Nothing, each statement reading it fails and is skipped, so
        ' slot 1 keeps the "Secondary" label and the empty strings set just before each read.
        ' The owner slot behaves the same way.
        ReDim Preserve sSiteCollectionAdminUsersLoginNames(1)
        sSiteCollectionAdminUsersLoginNames(1) = "Secondary"
        ReDim Preserve sSiteCollectionAdminUsersDisplayNames(1)
        sSiteCollectionAdminUsersDisplayNames(1) = ""
        sSecondaryAdminUsersName = sSPSite.SecondaryContact.Name
        sSiteCollectionAdminUsersDisplayNames(1) = sSecondaryAdminUsersName
        ReDim Preserve sSiteCollectionAdminUsersName(1)
        sSiteCollectionAdminUsersName(1) = ""
        sSiteCollectionAdminUsersName(1) = sSPSite.SecondaryContact.LoginName
        ReDim Preserve sSiteCollectionAdminUsersEmailAddress(1)
        sSiteCollectionAdminUsersEmailAddress(1) = ""
        sSiteCollectionAdminUsersEmailAddress(1) = sSPSite.SecondaryContact.Email


        ' UBound is 1 here, so i starts at 2, the first slot after the owner and the secondary
        ' contact.
        i = UBound(sSiteCollectionAdminUsersLoginNames) + 1
        sRootWeb = sSPSite.OpenWeb

        If sRootWeb IsNot Nothing Then
            ' Only users with IsSiteAdmin are copied. When there are none, the arrays keep
            ' just the two fixed entries.
            For Each sSiteCollectionAdminUsers In sRootWeb.SiteUsers
                sTempAdminUserType = "Others"
                sTempAdminUsersName = ""
                sTempAdminUsersDisplayName = ""
                sTempAdminUsersEmailAddress = ""
                If sSiteCollectionAdminUsers IsNot Nothing Then
                    If sSiteCollectionAdminUsers.IsSiteAdmin Then
                        sTempAdminUsersName = sSiteCollectionAdminUsers.Name
                        sTempAdminUsersDisplayName = sSiteCollectionAdminUsers.LoginName
                        sTempAdminUsersEmailAddress = sSiteCollectionAdminUsers.Email
                        ' Matching is by Name, not by login, so a site admin whose name equals
                        ' the owner's or the secondary contact's is treated as that person and
                        ' not added again. An empty owner or contact name matches nobody.
                        If sPrimaryAdminUsersName <> "" And sTempAdminUsersName = sPrimaryAdminUsersName Then
                            sTempAdminUserType = "Primary"
                        ElseIf sSecondaryAdminUsersName <> "" And sTempAdminUsersName = sSecondaryAdminUsersName Then
                            sTempAdminUserType = "Secondary"
                        Else
                            sTempAdminUserType = "Others"
                        End If
                        If sTempAdminUserType = "Others" Then
                            ReDim Preserve sSiteCollectionAdminUsersLoginNames(i)
                            sSiteCollectionAdminUsersLoginNames(i) = sTempAdminUserType
                            ReDim Preserve sSiteCollectionAdminUsersDisplayNames(i)
                            sSiteCollectionAdminUsersDisplayNames(i) = sTempAdminUsersName
                            ReDim Preserve sSiteCollectionAdminUsersName(i)
                            sSiteCollectionAdminUsersName(i) = sTempAdminUsersDisplayName
                            ReDim Preserve sSiteCollectionAdminUsersEmailAddress(i)
                            sSiteCollectionAdminUsersEmailAddress(i) = sTempAdminUsersEmailAddress
                            i += 1
                        End If
                    End If
                End If
            Next
        End If

        If sSiteCollectionAdminUsers IsNot Nothing Then
            sSiteCollectionAdminUsers = Nothing
        End If


        If sRootWeb IsNot Nothing Then
            sRootWeb.Close()
            sRootWeb.Dispose()
            sRootWeb = Nothing
        End If

        Exit Sub
ErrHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSiteCollectionAdminUsers()", (Err.Number & vbTab & Err.Description & vbTab & sSPSite.Url))
        Resume Next
    End Sub
    Private Sub OnProcessCancel(sender As Object, e As ProcessCancelEventArgs)
        RtuK2("Canceling...", 0)
        Me._isCanceled = True
        wb.CanCancel = False
        e.Cancel = False
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")
    End Sub
    Private Sub OnProcessStart(sender As Object, e As ProcessStartEventArgs)
        Pelvera.PELMEDOR.UniversalUpdater.Attach(wb, e.ProcessName)
        wb.CanCancel = True
        rf()
        Pelvera.PELMEDOR.UniversalUpdater.Detach()
    End Sub
#End Region

End Class
