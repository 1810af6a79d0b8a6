' Writes farm-scoped SharePoint feature data into a report table and collects a site collection's
' administrators into four parallel arrays. Cancel and start handlers for a long-running
' collection process are also here. The feature export builds one DataRow at a time and sends each
' row to the database through the shared adapter before building the next, so the table never
' holds more than one pending row. The admin lookup uses On Error with Resume Next, so a failing
' read is logged and leaves an empty slot rather than ending the call.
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
    ''' <summary>
    ''' In this file it is only set, by OnProcessCancel.
    ''' </summary>
    Dim _isCanceled As Boolean
#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads the features of the local farm's web services and writes one database row per
    ''' farm-scoped feature, or one per activation dependency when the feature has any; errors are
    ''' logged, not thrown.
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
                ' If the collection cannot be built, the error is logged, the collection stays
                ' Nothing and no rows are written.
                lSPWebServiceCollection = New SPWebServiceCollection(SPFarm.Local)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "webServiceCollection Error", ex.Message)
            End Try
            If lSPWebServiceCollection IsNot Nothing Then
                'Getting LCID from Web services collection
                If CommonFunctions2.GetSharePointLocaleId(lLCID) Then
                    Dim lCulture As New CultureInfo(lLCID)
                    For Each service As SPWebService In lSPWebServiceCollection
                        If service IsNot Nothing Then
                            lSPFeatureCollection = service.Features
                            If lSPFeatureCollection IsNot Nothing Then
                                For Each lSPFeature In lSPFeatureCollection
                                    If lSPFeature IsNot Nothing Then
                                        ' Definitions with any other scope are skipped.
                                        If lSPFeature.Definition.Scope = SPFeatureScope.Farm Then

                                            ' A feature with three activation dependencies
                                            ' produces three rows that repeat its own columns and
                                            ' differ only in the dependency column; a feature with
                                            ' none produces one row where that column keeps its
                                            ' default.
                                            If lSPFeature.Definition.ActivationDependencies.Count > 0 Then
                                                lActivationDependencies = lSPFeature.Definition.ActivationDependencies
                                                If lActivationDependencies IsNot Nothing Then
                                                    For Each lActivationDependency In lActivationDependencies
                                                        If lActivationDependency IsNot Nothing Then
                                                            ddr = Me._reportTable.NewRow

                                                            ' Each column has its own Try, so a property that
                                                            ' throws leaves "" in that column instead of losing
                                                            ' the whole row.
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
                                                                ' The dependency's FeatureId is looked up in the
                                                                ' farm's feature definitions; if the lookup or its
                                                                ' DisplayName throws, the column is "".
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
                                                                ' Add, then Update, then Clear: the row is written
                                                                ' right away, and clearing afterwards leaves the
                                                                ' table empty so the next Update sends only the next
                                                                ' row.
                                                                Me._reportTable.Rows.Add(ddr)
                                                                If Not ddr Is Nothing Then ddr = Nothing
                                                                Me._reportAdapter.Update(Me._reportTable)
                                                                Me._reportTable.Rows.Clear()
                                                            Catch ex As Exception
                                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "Table Upadation", ex.Message)
                                                                ' Clearing on failure drops the row that failed, so
                                                                ' it is not sent again with the next one.
                                                                Me._reportTable.Rows.Clear()
                                                            End Try
                                                        End If
                                                    Next
                                                    lActivationDependencies = Nothing
                                                End If
                                            Else
                                                ' Row for a feature without activation dependencies,
                                                ' filled the same way but without the dependency
                                                ' column.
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
                                                    ' Same one-row write and clear as in the dependency
                                                    ' branch.
                                                    Me._reportTable.Rows.Add(ddr)
                                                    If Not ddr Is Nothing Then ddr = Nothing
                                                    Me._reportAdapter.Update(Me._reportTable)
                                                    Me._reportTable.Rows.Clear()
                                                Catch ex As Exception
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "Table Updation", ex.Message)
                                                    Me._reportTable.Rows.Clear()
                                                End Try
                                            End If
                                        End If
                                    End If
                                Next
                                lSPFeatureCollection = Nothing
                            End If
                        End If
                        Exit For
                    Next
                End If
            End If
            lSPWebServiceCollection = Nothing
        Catch ex As Exception
            ' An exception outside the per-column and per-row handlers ends the whole scan; rows
            ' already sent stay in the database.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills four parallel arrays, where one index describes one person: index 0 the site owner,
    ''' index 1 the secondary contact, and index 2 onward each other site admin of the opened web.
    ''' The first array holds the role label "Primary", "Secondary" or "Others", the second the
    ''' user's Name, the third the LoginName and the fourth the email.
    ''' </summary>
    Private Sub GetSiteCollectionAdminUsers2(ByRef sSPSite As SPSite, ByRef sSiteCollectionAdminUsersLoginNames() As String, _
                                            ByRef sSiteCollectionAdminUsersDisplayNames() As String, ByRef sSiteCollectionAdminUsersName() As String, _
                                            ByRef sSiteCollectionAdminUsersEmailAddress() As String)
        ' Any failing statement is logged with the site URL and execution resumes at the next
        ' statement, which is why each slot is set to "" before it is read: a failed read leaves
        ' "".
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


        ' ReDim Preserve down to bound 0 cuts each caller array to one element, and index 0 is
        ' then overwritten, so nothing the caller passed in survives.
        ReDim Preserve sSiteCollectionAdminUsersLoginNames(0)
        sSiteCollectionAdminUsersLoginNames(0) = "Primary"
        ReDim Preserve sSiteCollectionAdminUsersDisplayNames(0)
        sSiteCollectionAdminUsersDisplayNames(0) = ""
        ' If reading the owner fails, this name stays "", and the non-empty check below keeps
        ' admins with an empty Name from being classed as Primary.
        sPrimaryAdminUsersName = sSPSite.Owner.Name
        sSiteCollectionAdminUsersDisplayNames(0) = sPrimaryAdminUsersName
        ReDim Preserve sSiteCollectionAdminUsersName(0)
        sSiteCollectionAdminUsersName(0) = ""
        sSiteCollectionAdminUsersName(0) = sSPSite.Owner.LoginName
        ReDim Preserve sSiteCollectionAdminUsersEmailAddress(0)
        sSiteCollectionAdminUsersEmailAddress(0) = ""
        sSiteCollectionAdminUsersEmailAddress(0) = sSPSite.Owner.Email


        ' Index 1 has the same layout as index 0, for the secondary contact.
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


        ' With two fixed slots, i starts at 2.
        i = UBound(sSiteCollectionAdminUsersLoginNames) + 1
        sRootWeb = sSPSite.OpenWeb

        If sRootWeb IsNot Nothing Then
            For Each sSiteCollectionAdminUsers In sRootWeb.SiteUsers
                sTempAdminUserType = "Others"
                sTempAdminUsersName = ""
                sTempAdminUsersDisplayName = ""
                sTempAdminUsersEmailAddress = ""
                If sSiteCollectionAdminUsers IsNot Nothing Then
                    ' Only site admins are considered, and they are matched to the owner and
                    ' secondary contact by Name, so such matches are skipped because they already
                    ' sit at index 0 or 1. For example, owner A, secondary B and admins A, C, D
                    ' give indices 0 to 3: Primary A, Secondary B, Others C, Others D.
                    If sSiteCollectionAdminUsers.IsSiteAdmin Then
                        sTempAdminUsersName = sSiteCollectionAdminUsers.Name
                        sTempAdminUsersDisplayName = sSiteCollectionAdminUsers.LoginName
                        sTempAdminUsersEmailAddress = sSiteCollectionAdminUsers.Email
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
                            ' The LoginName goes into the third array, matching what indexes 0 and
                            ' 1 hold there, and the Name went into the second.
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


        ' The web opened by OpenWeb is closed and disposed here; if OpenWeb failed, sRootWeb is
        ' Nothing and this is skipped.
        If sRootWeb IsNot Nothing Then
            sRootWeb.Close()
            sRootWeb.Dispose()
            sRootWeb = Nothing
        End If

        Exit Sub
ErrHandler:

        ' The entry joins error number, description and site URL with tabs, and Resume Next then
        ' continues after the statement that failed.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSiteCollectionAdminUsers()", (Err.Number & vbTab & Err.Description & vbTab & sSPSite.Url))
        Resume Next
    End Sub
    ''' <summary>
    ''' Shows "Canceling..." with value 0, sets the cancel flag, turns CanCancel off and logs the
    ''' request; e.Cancel is set False.
    ''' </summary>
    Private Sub OnProcessCancel(sender As Object, e As ProcessCancelEventArgs)
        UpdateStatus("Canceling...", 0)
        Me._isCanceled = True
        wb.CanCancel = False
        e.Cancel = False
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")
    End Sub
    ''' <summary>
    ''' Attaches the updater with the process name before the run and detaches it after, with
    ''' CanCancel on during the run.
    ''' </summary>
    Private Sub OnProcessStart(sender As Object, e As ProcessStartEventArgs)
        Pelvera.PELMEDOR.UniversalUpdater.Attach(wb, e.ProcessName)
        wb.CanCancel = True
        rf()
        Pelvera.PELMEDOR.UniversalUpdater.Detach()
    End Sub
#End Region

End Class
