' Writes SharePoint feature details and blocked file extensions into the report table, saving each
' row to the database through `_reportAdapter` one at a time. `WriteFeatureInfo` walks a feature
' collection, with titles and descriptions localized by the SharePoint locale id. It writes one
' row per activation dependency, or a single row for a feature with none. `ReportPageVisits`
' chooses either every content web application plus Central Administration, or the one application
' found from `_siteUrl`, and hands each one to `WriteBlockedFileTypesInfo`. Each row is added,
' pushed with `Update` and then cleared from the table, and failures are logged while the walk
' goes on.
Imports System.Collections.ObjectModel
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class WebApplicationReport
    Implements IPermissionReporter

    ''' <summary>
    ''' The two kinds of row carry different columns. Dependency rows fill `Action Dependency
    ''' Feature`, `Scope` and `Version`, while rows for features without dependencies fill `Hidden`
    ''' instead. For example, a feature with two activation dependencies yields two rows that differ
    ''' only in `Action Dependency Feature`. When `GWebURL` is empty, `Site URL` is left unset.
    ''' </summary>
    Private Sub WriteFeatureInfo(ByVal GSPFeatureCollection As SPFeatureCollection, ByRef GWebAppName As String, Optional ByVal GWebURL As String = "")
        Dim GSPFeatureDependencyCollection As SPFeatureDependencyCollection
        Dim GSPFeatureDependency As SPFeatureDependency
        Dim gfeature As SPFeature
        Dim gfeaturedefinition As SPFeatureDefinition
        Dim GLocalID As Integer
        ' If the locale id cannot be read, no rows are written for the whole collection and only a
        ' log entry is made.
        If CommonFunctions2.GetSharePointLocaleId(GLocalID) Then
            Dim GCultureInfo As New System.Globalization.CultureInfo(GLocalID)
            Dim GSkip As Boolean
            Try
                For Each gfeature In GSPFeatureCollection
                    ' The nested handlers log a failure for one feature and let the loop move on
                    ' to the next feature.
                    Try
                        gfeaturedefinition = gfeature.Definition
                        Try
                            ' `GSkip` is reset for each feature, so the status message is sent
                            ' once per feature, at its first row that saves without error.
                            GSkip = False
                            ' This reads `Definition` again rather than `gfeaturedefinition`. If
                            ' it is `Nothing`, the exception lands in the handler that logs "get
                            ' actionDependencies".
                            If gfeature.Definition.ActivationDependencies.Count > 0 Then
                                GSPFeatureDependencyCollection = gfeaturedefinition.ActivationDependencies
                                If Not GSPFeatureDependencyCollection Is Nothing Then
                                    For Each GSPFeatureDependency In GSPFeatureDependencyCollection
                                        Try
                                            Dim GDataTableRow As DataRow
                                            GDataTableRow = _reportTable.NewRow()
                                            GDataTableRow("Web Application") = GWebAppName
                                            If GWebURL <> "" Then
                                                GDataTableRow("Site URL") = GWebURL
                                            End If
                                            GDataTableRow("Feature Name") = gfeature.Definition.GetTitle(GCultureInfo)
                                            GDataTableRow("Feature Folder Name") = gfeature.Definition.DisplayName
                                            GDataTableRow("Description") = gfeature.Definition.GetDescription(GCultureInfo)
                                            Try
                                                ' Looks up the dependency's display name by its
                                                ' `FeatureId` in the farm's feature definitions. If
                                                ' that fails, it is logged and the column stays
                                                ' empty, but the row is still saved.
                                                GDataTableRow("Action Dependency Feature") = gfeature.Definition.Farm.FeatureDefinitions(GSPFeatureDependency.FeatureId).DisplayName
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                            End Try
                                            GDataTableRow("Scope") = gfeature.FeatureDefinitionScope.ToString()
                                            GDataTableRow("Version") = gfeature.Version.Major & "." & gfeature.Version.Minor
                                            _reportTable.Rows.Add(GDataTableRow)
                                            GDataTableRow = Nothing
                                            ' `Update` saves the single pending row. Clearing
                                            ' afterwards keeps the next `Update` from seeing that
                                            ' row again.
                                            _reportAdapter.Update(_reportTable)
                                            _reportTable.Rows.Clear()

                                            If GSkip = False Then
                                                UpdateStatus("Retrieving " & _reportName & " information for '" & GWebAppName & "'", 0)
                                                GSkip = True
                                            End If
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFeaturesInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                            ' Drops a partly filled or unsaved row so it is not
                                            ' carried along with the next dependency's row.
                                            _reportTable.Rows.Clear()
                                        End Try
                                    Next
                                    GSPFeatureDependencyCollection = Nothing
                                End If
                            Else
                                Try
                                    Dim GDataTableRow As DataRow
                                    ' Same save-then-clear pattern as the dependency branch, with
                                    ' `Hidden` taking the place of the dependency, scope and
                                    ' version columns.
                                    GDataTableRow = _reportTable.NewRow()
                                    GDataTableRow("Web Application") = GWebAppName
                                    If GWebURL <> "" Then
                                        GDataTableRow("Site URL") = GWebURL
                                    End If
                                    GDataTableRow("Feature Name") = gfeature.Definition.GetTitle(GCultureInfo)
                                    GDataTableRow("Feature Folder Name") = gfeature.Definition.DisplayName
                                    GDataTableRow("Description") = gfeature.Definition.GetDescription(GCultureInfo)
                                    GDataTableRow("Hidden") = gfeature.Definition.Hidden.ToString()
                                    _reportTable.Rows.Add(GDataTableRow)
                                    GDataTableRow = Nothing
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()

                                    If GSkip = False Then
                                        UpdateStatus("Retrieving " & _reportName & " information for '" & GWebAppName & "'", 0)
                                        GSkip = True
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
    ''' <summary>
    ''' Despite its name, this collects blocked file types for web applications. `Resume Next` in
    ''' the handler continues at the statement after the one that failed, so an error on one
    ''' application is logged and the remaining ones are still processed.
    ''' </summary>
    Public Sub ReportPageVisits()
        On Error GoTo ErrorHandler
        Dim gspwebapp As SPWebApplication
        Dim GURLZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
        UpdateStatus("Connecting to SharePoint...", 0)
        ' A `_reportScope` of 1 covers every web application of the content service. Any other
        ' value covers only the application that contains `_siteUrl`.
        If _reportScope = 1 Then
            Dim GSPWebApplicationCollection As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
            If Not GSPWebApplicationCollection Is Nothing Then
                For Each gspwebapp In GSPWebApplicationCollection
                    If Not gspwebapp Is Nothing Then
                        ' Checked before each application. A cancel exits at once, so the Central
                        ' Administration application is skipped as well.
                        If WriteCancel() Then Exit Sub
                        WriteBlockedFileTypesInfo(gspwebapp)
                    End If
                Next
                gspwebapp = Nothing
                ' Central Administration is taken from `SPAdministrationWebApplication.Local` and
                ' written after the loop, separately from the content-service applications.
                gspwebapp = SPAdministrationWebApplication.Local
                WriteBlockedFileTypesInfo(gspwebapp)
                GSPWebApplicationCollection = Nothing
            End If
        Else
            gspwebapp = SPWebApplication.Lookup(New Uri(_siteUrl))
            ' Only the single-application branch sets the progress total and resets the processed
            ' count; the farm branch leaves both unchanged.
            ProgressTotal = 1
            _processedSiteCount = 0
            WriteBlockedFileTypesInfo(gspwebapp)
        End If
        gspwebapp = Nothing
        Exit Sub
ErrorHandler:
        ' The log entry holds the error number, the description and, when an application is set,
        ' its response URL for the zone found from `_siteUrl`.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationPageVisitsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(gspwebapp IsNot Nothing, gspwebapp.GetResponseUri(GURLZone).ToString, ""))
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes one row per blocked extension, filling only the `Web Application` and `Blocked File
    ''' Types` columns. A `Nothing` or empty extension collection writes nothing.
    ''' </summary>
    Private Sub WriteBlockedFileTypesInfo(ByRef GSPWebApp As SPWebApplication)
        Dim GBlockedFileExtensions As New Collection(Of String)
        Dim GWebAppName As String = ""
        Dim GURLZone As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)
        Try
            ' The Central Administration application gets its display name from
            ' `GetCentralAdminName2`, which is applied to its response URL in the zone derived
            ' from `_siteUrl`. Other applications use `Name`.
            If GSPWebApp.IsAdministrationWebApplication Then
                GWebAppName = CommonFunctions2.GetCentralAdminName2(GSPWebApp.GetResponseUri(GURLZone).ToString())
            Else
                GWebAppName = GSPWebApp.Name
            End If
            ' Replaces the empty collection created above with the application's own list.
            GBlockedFileExtensions = GSPWebApp.BlockedFileExtensions
            If Not GBlockedFileExtensions Is Nothing AndAlso GBlockedFileExtensions.Count > 0 Then
                Dim GSkip As Boolean = False
                For Each GFileExtension As String In GBlockedFileExtensions
                    Dim GDataTableRow As DataRow
                    GDataTableRow = _reportTable.NewRow()
                    GDataTableRow("Web Application") = GWebAppName
                    GDataTableRow("Blocked File Types") = GFileExtension
                    _reportTable.Rows.Add(GDataTableRow)
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    GDataTableRow = Nothing
                    If GSkip = False Then
                        ' The status text uses `GSPWebApp.Name`, not `GWebAppName`, so for Central
                        ' Administration it can differ from the name stored in the rows.
                        UpdateStatus("Retrieving " & _reportName & " information for '" & GSPWebApp.Name & "'", 0)
                        GSkip = True
                    End If
                Next
                GBlockedFileExtensions = Nothing
            End If
        Catch ex As Exception

            ' Any failure ends the loop for this application. The message is logged together with
            ' the application's response URL, and rows already saved stay in the database.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteBlockedFileTypesInformationIntoDB()", ex.Message & vbTab & GSPWebApp.GetResponseUri(GURLZone).ToString)
        Finally
            GBlockedFileExtensions = Nothing
        End Try
    End Sub

End Class
