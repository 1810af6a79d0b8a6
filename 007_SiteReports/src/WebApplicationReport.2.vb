Imports System.Xml

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Taxonomy

Imports Pelvera.Office.Application.Logging

Imports Pelvera.PELMEDOR

Partial Public Class WebApplicationReport : Implements IPermissionReporter
#Region "Instance Members"
    Private ProgressTotal As Integer
    Private _rowCounts As List(Of Integer)

    Private _statusEventSource As TaskRunnerStatusUpdateEventSource
#End Region

#Region "General Functions"
    Private Function GetTimeZoneName(ByVal tzIndex As Int16, ByVal farmPath As String, ByVal waInstance As SPWebApplication) As String
        Dim xmldoc As New XmlDataDocument()
        Dim urlZone As SPUrlZone

        urlZone = CommonFunctions.FindUrlZone(_siteUrl)
        Try
            Dim timeZoneNodes As XmlNodeList

            ' The file path is the drive from GetSharePointInstallPath2 plus a fixed folder. An
            ' empty farmPath makes the path relative.
            xmldoc.Load(farmPath & "\Program Files\Common Files\Microsoft Shared\web server extensions\12\CONFIG\timezone.xml")
            timeZoneNodes = xmldoc.DocumentElement.GetElementsByTagName("TimeZones")

            Dim xmlp As XmlNode
            xmlp = timeZoneNodes(0)
            Dim child As XmlNode
            ' tzIndex is a zero-based position among the first TimeZones element's children. Any
            ' failure, including an out-of-range index, is logged and gives "".
            child = xmlp.ChildNodes(tzIndex)
            Return child.Attributes.Item("Name").Value

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetTimeZone()", ex.Message & " - " & waInstance.GetResponseUri(urlZone).ToString)
        End Try
        Return ""
    End Function


    Private Function GetSharePointInstallPath2() As String
        Try
            Dim obj As Object
            Dim ipaf As String
            Dim urlZone As SPUrlZone

            urlZone = CommonFunctions.FindUrlZone(_siteUrl)
            ' Reads the _vti_adm path of the Central Administration IIS site through ADSI. The
            ' call is late-bound on Object, so failures surface only at run time.
            obj = GetObject("IIS://" & Environment.MachineName & "/w3svc/" & _
            SPAdministrationWebApplication.Local.IisSettings(urlZone).PreferredInstanceId.ToString & _
            "/ROOT/_vti_adm")
            ipaf = obj.Get("Path")
            ' Keeps the drive letter and colon. Example: "C:\Program Files\..." gives "C:".
            ' Returns "" on any failure.
            ipaf = ipaf.Substring(0, 2)
            Return ipaf
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSharePointInstallPath()", ex.Message)
        End Try
        Return ""
    End Function
#End Region

#Region "Web Application E-mail Settings"

    Private Sub ReportWebApplicationEmailSettings()
        ' Any failing statement is logged, and execution resumes at the next statement. One bad
        ' web application or property does not stop the report.
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Connecting to SharePoint...", 0)
        Dim waInstance As SPWebApplication
        Dim waCollection As SPWebApplicationCollection
        waCollection = SPWebService.ContentService.WebApplications
        If Not waCollection Is Nothing Then
            For Each waInstance In waCollection
                ' Cancelling exits before the next web application and also skips the Central
                ' Administration pass.
                If Me.IsCancelled = True Then
                    Exit Sub
                End If
                WriteEmailSettingsToDb(waInstance)
            Next
            ' ContentService.WebApplications does not include Central Administration, so it is
            ' written separately after the content web applications.
            waInstance = Nothing
            waInstance = SPAdministrationWebApplication.Local
            WriteEmailSettingsToDb(waInstance)
            waCollection = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationEmailSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub

    Private Sub WriteEmailSettingsToDb(ByVal waInstance As SPWebApplication)
        On Error GoTo ErrorHandler
        Const FromAddress As String = "From Address"
        Const ReplyToAddress As String = "Reply To Address"
        Const OutboundSMTPServer As String = "Outbound SMTP Server"

        Dim isLoadedSummary As Boolean = False

        If Not waInstance Is Nothing Then
            Dim s2DB As DataRow
            s2DB = _reportTable.NewRow
            If waInstance.IsAdministrationWebApplication Then
                Dim urlzone As SPUrlZone
                urlzone = CommonFunctions.FindUrlZone(_siteUrl)
                ' Central Administration is named from its response URI in the zone found for
                ' _siteUrl. Other web applications use Name.
                s2DB("Web Application") = CommonFunctions2.GetCentralAdminName2(waInstance.GetResponseUri(urlzone).ToString)
            Else
                s2DB("Web Application") = waInstance.Name
            End If

            s2DB(FromAddress) = waInstance.OutboundMailSenderAddress
            s2DB(ReplyToAddress) = waInstance.OutboundMailReplyToAddress

            Dim outboundSMTPSettings As SPOutboundMailServiceInstance = waInstance.OutboundMailServiceInstance
            ' When no outbound mail service instance exists, the SMTP column is left empty.
            If Not outboundSMTPSettings Is Nothing Then
                s2DB(OutboundSMTPServer) = outboundSMTPSettings.Server.Name
            End If

            _reportTable.Rows.Add(s2DB)
            ' The row is sent right away and the table is cleared, so the table holds at most one
            ' row between calls.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            s2DB = Nothing

            ' The flag is local, so the status is posted once per web application.
            If isLoadedSummary = False Then
                Me.UpdateStatus("Retrieving " & _reportName & " information for '" & waInstance.Name & "'", 0)
                isLoadedSummary = True
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationEmailSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub
#End Region

#Region "Managed Metadata"

    Private Sub ReportManagedMetadata()
        On Error GoTo ErrorHandler
        Dim oWeb As SPWeb = Nothing
        Dim urlZone As SPUrlZone
        Dim webapp As SPWebApplication = Nothing
        Dim webappColl As SPWebApplicationCollection

        urlZone = CommonFunctions.FindUrlZone(_siteUrl)
        webappColl = SPWebService.ContentService.WebApplications

        ' With _reportScope equal to 1, no metadata is reported.
        If Me._reportScope <> 1 Then
            ' This trims the field itself, so later FindUrlZone calls in this run see the URL
            ' without the trailing slash.
            If _siteUrl.EndsWith("/") Then
                _siteUrl = _siteUrl.TrimEnd(New Char() {"/"c})
            End If

            webapp = SPWebApplication.Lookup(New Uri(_siteUrl))

            If Not webapp Is Nothing Then
                Dim siteColl As SPSiteCollection = webapp.Sites

                If Not siteColl Is Nothing Then
                    ' The progress total is the site count of this one web application, and the
                    ' processed count restarts at zero.
                    Me.ProgressTotal = siteColl.Count
                    Me._processedSiteCount = 0

                    For Each site As SPSite In siteColl
                        If Me.IsCancelled = True Then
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

        UpdateStatus("Retrieving details for '" & parentWebApp.Name & "'", 0)

        s2DB = _reportTable.NewRow
        tempArr = New System.Collections.ArrayList
        rowCount = 4

        ' With no term store, a single row holding only the web application name is written.
        If termStores.Count > 0 Then
            For Each store As TermStore In termStores
                If Me.IsCancelled = True Then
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
                    If Me.IsCancelled = True Then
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
            urlZone = CommonFunctions.FindUrlZone(_siteUrl)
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

#End Region

#Region "Web Application Managed Path"

    Private Sub ReportManagedPaths()
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Connecting to SharePoint...", 0)

        Dim farmPath As String
        Dim waInstance As SPWebApplication
        Dim waCollection As SPWebApplicationCollection

        waCollection = SPWebService.ContentService.WebApplications
        farmPath = GetSharePointInstallPath2()

        If Not waCollection Is Nothing Then
            For Each waInstance In waCollection
                If Me.IsCancelled = True Then
                    Exit Sub
                End If

                WriteManagedPathsToDb(waInstance)
            Next
            waInstance = Nothing
            waInstance = SPAdministrationWebApplication.Local
            WriteManagedPathsToDb(waInstance)

            waCollection = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationManagedPath()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub

    Private Sub WriteManagedPathsToDb(ByVal waInstance As SPWebApplication)
        On Error GoTo ErrorHandler
        Const WebApplication As String = "Web Application"
        Const NumberOfManagedPaths As String = "Number of Managed Paths"
        Const ManagedPathName As String = "Managed Path Name"
        Const ManagedPathType As String = "Managed Path Type"

        Dim isLoadedSummary As Boolean = False

        If Not waInstance Is Nothing Then
            Dim waName As String = ""
            Dim urlZone As SPUrlZone

            urlZone = CommonFunctions.FindUrlZone(_siteUrl)
            If waInstance.IsAdministrationWebApplication Then
                waName = CommonFunctions2.GetCentralAdminName2(waInstance.GetResponseUri(urlZone).ToString)
            Else
                waName = waInstance.Name
            End If

            Dim webapplicationPrefixColl As SPPrefixCollection = waInstance.Prefixes
            For Each webApplicationPrefix As SPPrefix In webapplicationPrefixColl
                Dim s2DB As DataRow
                s2DB = _reportTable.NewRow
                s2DB(WebApplication) = waName
                ' The same count repeats on every row of a web application. Three prefixes give
                ' three rows, each showing "3".
                s2DB(NumberOfManagedPaths) = webapplicationPrefixColl.Count.ToString
                ' The name is stored with a leading slash, so an empty prefix name becomes "/".
                s2DB(ManagedPathName) = "/" & webApplicationPrefix.Name
                s2DB(ManagedPathType) = webApplicationPrefix.PrefixType.ToString
                _reportTable.Rows.Add(s2DB)
                s2DB = Nothing
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                ' The status is posted on the first prefix only. A web application with no
                ' prefixes posts none.
                If isLoadedSummary = False Then
                    Me.UpdateStatus("Retrieving " & _reportName & " information for '" & waInstance.Name & "'", 0)
                    isLoadedSummary = True
                End If
            Next
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationManagedPathIntoDB()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub

#End Region

    Public Property StatusUpdateSource() As TaskRunnerStatusUpdateEventSource
        Get
            Return _statusEventSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
        End Set
    End Property

#Region "Web Application Content Database"

    Private Sub ReportContentDatabases()
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Connecting to SharePoint...", 0)

        Dim waInstance As SPWebApplication
        Dim waCollection As SPWebApplicationCollection

        waCollection = SPWebService.ContentService.WebApplications

        If Not waCollection Is Nothing Then
            For Each waInstance In waCollection
                If Me.IsCancelled = True Then
                    Exit Sub
                End If
                WriteContentDatabaseInfoToDb(waInstance)
            Next
            waInstance = Nothing
            waInstance = SPAdministrationWebApplication.Local
            WriteContentDatabaseInfoToDb(waInstance)
            waCollection = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationContentDatabaseInformation()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub


    Private Sub WriteContentDatabaseInfoToDb(ByVal waInstance As SPWebApplication)
        On Error GoTo ErrorHandler
        Const WebApplication As String = "Web Application"
        Const DatabaseName As String = "Database Name"
        Const DatabaseStatus As String = "Database Status"
        Const DatabaseServer As String = "Database Server"
        Const ExistsInFarm As String = "Exists In Farm"
        Const AttachedToFarm As String = "Attached To Farm"
        Const CurrentNumberOfSites As String = "Current Number of Sites"
        Const SiteLevelWarning As String = "Site Level Warning"
        Const MaximumNumberOfSites As String = "Maximum Number of Sites"
        Const DiskSizeRequiredForBackup As String = "Disk Size Required For Backup (in MB)"

        Dim webApplicationDBs As SPContentDatabaseCollection
        Dim DiskSizeRequired As ULong = 0
        Dim Dsrequired As ULong = 0
        Dim isLoadedSummary As Boolean = False

        If Not waInstance Is Nothing Then
            Dim urlZone As SPUrlZone
            urlZone = CommonFunctions.FindUrlZone(_siteUrl)

            ' UInt64.MaxValue. A DiskSizeRequired equal to this value, or to zero, leaves the
            ' backup-size column empty.
            Dsrequired = &HFFFFFFFFFFFFFFFFUL
            webApplicationDBs = waInstance.ContentDatabases

            ' One row per content database. A web application with no databases writes nothing.
            For Each webApplicationDB As SPContentDatabase In webApplicationDBs
                DiskSizeRequired = 0
                Dim s2DB As DataRow
                s2DB = _reportTable.NewRow

                If waInstance.IsAdministrationWebApplication Then
                    s2DB(WebApplication) = CommonFunctions2.GetCentralAdminName2(waInstance.GetResponseUri(urlZone).ToString)
                Else
                    s2DB(WebApplication) = waInstance.Name
                End If

                s2DB(DatabaseName) = webApplicationDB.Name
                s2DB(DatabaseStatus) = webApplicationDB.Status.ToString
                s2DB(DatabaseServer) = webApplicationDB.Server
                ' Both flags are stored as "Yes" or "No" text, not as booleans.
                s2DB(ExistsInFarm) = IIf(webApplicationDB.ExistsInFarm, "Yes", "No")
                s2DB(AttachedToFarm) = IIf(webApplicationDB.IsAttachedToFarm, "Yes", "No")
                s2DB(CurrentNumberOfSites) = webApplicationDB.CurrentSiteCount
                s2DB(SiteLevelWarning) = webApplicationDB.WarningSiteCount
                s2DB(MaximumNumberOfSites) = webApplicationDB.MaximumSiteCount
                DiskSizeRequired = webApplicationDB.DiskSizeRequired
                If DiskSizeRequired <> Dsrequired And DiskSizeRequired <> 0 Then
                    ' Bytes to megabytes, rounded to two decimals through the format string.
                    ' Example: 1572864 / 1048576 = 1.5, which gives "1.50" and then 1.5.
                    s2DB(DiskSizeRequiredForBackup) = CDbl(Format((DiskSizeRequired / 1048576), "#.00"))
                End If
                _reportTable.Rows.Add(s2DB)
                s2DB = Nothing
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                If isLoadedSummary = False Then
                    Me.UpdateStatus("Retrieving " & _reportName & " information for '" & waInstance.Name & "'", 0)
                    isLoadedSummary = True
                End If
            Next
            webApplicationDBs = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationContentDatabaseInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub

#End Region

#Region "Web Application Data Retrieval Settings"

    Private Sub ReportDataRetrievalSettings()
        On Error GoTo ErrorHandler
        Me.UpdateStatus("Connecting to SharePoint...", 0)
        Dim waInstance As SPWebApplication
        Dim waCollection As SPWebApplicationCollection
        waCollection = SPWebService.ContentService.WebApplications
        If Not waCollection Is Nothing Then
            For Each waInstance In waCollection
                If Me.IsCancelled = True Then
                    Exit Sub
                End If
                WriteDataRetrievalSettings(waInstance)
            Next
            waInstance = Nothing
            waInstance = SPAdministrationWebApplication.Local
            WriteDataRetrievalSettings(waInstance)
            waCollection = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationDataRetrievalSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub
#End Region

End Class
