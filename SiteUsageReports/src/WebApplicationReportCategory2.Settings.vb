' Collects per-web-application settings from the SharePoint farm and writes them out one report
' row at a time. Each Report* method resets _totalCount and _processedCount, walks the content
' service's web applications while checking ShouldCancel, and calls its matching Save* method for
' each one, then once more for the local Central Administration application. Each Save* method
' fills a new row of the shared _reportTable, sends it through _reportAdapter.Update and clears
' the table, so every Update sees only the newest row. Errors are logged with the application name
' and execution resumes at the next statement, so a failing property read leaves its column unset
' instead of ending the report.
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging.ErrorLog

Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

    ''' <summary>
    ''' Writes one row with the self-service site creation flags of a web application; a Nothing
    ''' argument writes nothing. Central Administration is named from its response URI in the zone
    ''' that CommonFunctions.FindUrlZone picks for _targetUrl, while every other application uses
    ''' its Name.
    ''' </summary>
    Private Sub SaveSelfServiceSiteSettings(ByVal spWebApplication As SPWebApplication)

        ' With Resume Next in the handler, a failing statement is logged and the one after it
        ' runs, so the row can still be added with that column left unset.
        On Error GoTo ErrorHandler

        Dim isFirstTime As Boolean = False
        Dim row As DataRow
        If Not spWebApplication Is Nothing Then
            row = _reportTable.NewRow()
            If spWebApplication.IsAdministrationWebApplication Then
                Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                row("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApplication.GetResponseUri(zone).ToString)
            Else
                row("Web Application") = spWebApplication.Name
            End If

            row("Self Service Site Creation Enabled") = spWebApplication.SelfServiceSiteCreationEnabled
            row("Require Secondary Contact") = spWebApplication.RequireContactForSelfServiceSiteCreation

            _reportTable.Rows.Add(row)
            If Not row Is Nothing Then
                row = Nothing
            End If
            ' Update persists the row just added, and the Clear that follows keeps _reportTable
            ' from resending it on the next Save call.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            ' isFirstTime is a local initialised to False on each call, so this branch runs on
            ' every call that gets this far.
            If isFirstTime = False Then
                ReportProgress("Retrieving " + ReportName + " information for '" + spWebApplication.Name + "'", 0)
                isFirstTime = True
            End If
        End If
        Exit Sub

ErrorHandler:
        ' The logged method label is a fixed string that differs from this method's name; log
        ' searches must use the string as written.
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationSelfServiceSiteManagementInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Resolves the install drive once before the loop and hands it to every SaveGeneralSettings
    ''' call, where it prefixes the timezone.xml path.
    ''' </summary>
    Private Sub ReportGeneralSettings()

        On Error GoTo ErrHandler

        ReportProgress("Connecting to SharePoint...", 0)
        Dim installPath As String
        Dim spWebApplication As SPWebApplication
        Dim spWebAppCol As SPWebApplicationCollection
        spWebAppCol = SPWebService.ContentService.WebApplications
        _totalCount = spWebAppCol.Count
        _processedCount = 0
        installPath = GetSharePointInstallPath2()
        If Not spWebAppCol Is Nothing Then
            For Each spWebApplication In spWebAppCol
                ' A cancel leaves the method before the Central Administration call below, so a
                ' cancelled run writes no Central Administration row.
                If ShouldCancel() Then Exit Sub
                ' Keeps _totalCount at least 1 while items are being processed, even when the
                ' collection's Count reported zero.
                If _totalCount = 0 Then
                    _totalCount = 1
                End If
                _processedCount += 1
                SaveGeneralSettings(spWebApplication, installPath)

                ' After each item, OnTaskRunnerMarquee(False) is raised on StatusUpdateSource
                ' whenever _marqueeText holds text.
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
            Next

            ' Write Central Administration Site also.
            spWebApplication = Nothing
            ' Central Administration is reported last, through the same Save method, where
            ' IsAdministrationWebApplication selects its URI-based name.
            spWebApplication = SPAdministrationWebApplication.Local
            SaveGeneralSettings(spWebApplication, installPath)

            spWebApplication = Nothing
            spWebAppCol = Nothing
        End If

        Exit Sub

ErrHandler:
        ' Failures inside SaveGeneralSettings are handled by its own handler, so this one sees
        ' only failures in the enumeration and setup steps.
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationGeneralSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row of general settings for a web application; a Nothing argument writes nothing.
    ''' Several columns are filled only when the flag that governs them is on, and are otherwise
    ''' left unset.
    ''' </summary>
    Private Sub SaveGeneralSettings(ByVal spWebApplication As SPWebApplication, ByVal installPath As String)

        On Error GoTo ErrorHandler

        Dim isFirstTime As Boolean = False
        Dim row As DataRow
        If Not spWebApplication Is Nothing Then
            row = _reportTable.NewRow()
            If spWebApplication.IsAdministrationWebApplication Then
                Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                row("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApplication.GetResponseUri(zone).ToString)
            Else
                row("Web Application") = spWebApplication.Name
            End If

            ' A DefaultTimeZone of -1 skips the XML lookup and leaves the time zone column unset.
            If spWebApplication.DefaultTimeZone <> -1 Then
                ' The index is narrowed with CShort to match GetTimeZoneName; a failed lookup
                ' stores "" rather than leaving the column unset.
                row("Default Time Zone") = GetTimeZoneName(CShort(spWebApplication.DefaultTimeZone), installPath, spWebApplication)
            End If
            row("Default Quota Template") = spWebApplication.DefaultQuotaTemplate
            row("Presence Enabled") = spWebApplication.PresenceEnabled
            row("Maximum Upload Size (in MB)") = spWebApplication.MaximumFileSize
            row("Alerts Enabled") = spWebApplication.AlertsEnabled
            row("Alerts Limited") = spWebApplication.AlertsLimited
            ' The limit is recorded only when alerts are limited.
            If spWebApplication.AlertsLimited Then
                row("Maximum Alerts") = spWebApplication.AlertsMaximum
            End If
            row("RSS Feeds Enabled") = spWebApplication.SyndicationEnabled
            row("Blog API Enabled") = spWebApplication.MetaWeblogEnabled
            row("Blog API Authentication Enabled") = spWebApplication.MetaWeblogAuthenticationEnabled
            row("Security Validation Enabled") = spWebApplication.FormDigestSettings.Enabled
            row("Security Validation Expires") = spWebApplication.FormDigestSettings.Expires
            If spWebApplication.FormDigestSettings.Expires Then
                ' CInt rounds TotalMinutes to the nearest integer, with halves going to the even
                ' number: 90 seconds (1.5) gives 2, 150 seconds (2.5) gives 2.
                row("Security Validation Timeout (in mins)") = CInt(spWebApplication.FormDigestSettings.Timeout.TotalMinutes)
            End If
            row("Send Login Credentials By E-Mail") = spWebApplication.SendLoginCredentialsByEmail
            row("Event Handlers Enabled") = spWebApplication.EventHandlersEnabled
            row("Delete Log Entries") = spWebApplication.ChangeLogExpirationEnabled
            If spWebApplication.ChangeLogExpirationEnabled Then
                ' Days takes whole days only, so a retention of 15 days 12 hours is reported as
                ' 15.
                row("Log Retention Period (in days)") = spWebApplication.ChangeLogRetentionPeriod.Days
            End If
            row("Recycle Bin Enabled") = spWebApplication.RecycleBinEnabled
            row("Recycle Bin Cleanup Enabled") = spWebApplication.RecycleBinCleanupEnabled
            ' Retention period and second-stage quota are recorded only when cleanup is enabled.
            If spWebApplication.RecycleBinCleanupEnabled Then
                row("Recycle Bin Retention Period (in days)") = spWebApplication.RecycleBinRetentionPeriod
                row("Second Stage Recycle Bin Quota (in percentage)") = spWebApplication.SecondStageRecycleBinQuota
            End If

            _reportTable.Rows.Add(row)
            If Not row Is Nothing Then
                row = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If isFirstTime = False Then
                ReportProgress("Retrieving " + ReportName + " information for '" + spWebApplication.Name + "'", 0)
                isFirstTime = True
            End If
        End If
        Exit Sub

ErrorHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationGeneralSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the Name attribute of the child whose ID attribute equals timeZoneIndex under the
    ''' first TimeZones element of timezone.xml.
    ''' Any failure, including an ID with no matching child, is logged and returns "".
    ''' </summary>
    Private Function GetTimeZoneName(ByVal timeZoneIndex As Short, ByVal installPath As String, ByVal spWebApplication As SPWebApplication) As String

        Dim timeZoneName As String
        Dim xmlDoc As New XmlDataDocument()
        Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
        Try
            ' With no resolver, Load fetches no external resources such as DTDs referenced by the
            ' file.
            xmlDoc.XmlResolver = Nothing
            ' installPath is the two-character drive prefix from GetSharePointInstallPath2, e.g.
            ' "C:" gives "C:\Program Files\...\timezone.xml"; when it is "", the path starts at
            ' the root of the current drive.
            xmlDoc.Load(installPath + "\Program Files\Common Files\Microsoft Shared\web server extensions\12\CONFIG\timezone.xml")
            Dim timeZonesNode, timeZoneNode As XmlNode
            Dim timeZonesList As XmlNodeList = xmlDoc.DocumentElement.GetElementsByTagName("TimeZones")
            timeZonesNode = timeZonesList(0)
            ' The XPath matches any child element whose ID attribute equals the index as decimal
            ' text, e.g. 13 gives "*[@ID='13']"; with no match the node is Nothing and reading its
            ' attributes throws into the Catch.
            timeZoneNode = timeZonesNode.SelectSingleNode("*[@ID='" & timeZoneIndex & "']")
            timeZoneName = timeZoneNode.Attributes("Name").Value
        Catch ex As Exception
            ' The log entry uses the application's response URI in the _targetUrl zone to show
            ' which application failed.
            ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetTimeZone()", ex.Message + " - " + spWebApplication.GetResponseUri(zone).ToString())
            Return ""
        End Try
        Return timeZoneName

    End Function

    ''' <summary>
    ''' Returns the drive prefix of the physical path behind the _vti_adm virtual directory of the
    ''' IIS site that hosts Central Administration in the zone picked for _targetUrl, read through
    ''' the late-bound ADSI IIS provider. A path of "C:\Program Files\..." yields "C:"; any failure
    ''' is logged and returns "".
    ''' </summary>
    Private Function GetSharePointInstallPath2() As String

        Dim installPath As String
        Dim iisObject As Object
        Dim drivePath As String
        Dim zone As SPUrlZone
        Try
            zone = CommonFunctions.FindUrlZone(_targetUrl)
            Dim instanceId As Integer
            instanceId = SPAdministrationWebApplication.Local.IisSettings(zone).PreferredInstanceId
            iisObject = GetObject("IIS://" + Environment.MachineName + "/w3svc/" + instanceId.ToString() + "/ROOT/_vti_adm")
            drivePath = CStr(iisObject.Get("Path"))
            ' Keeps only the drive letter and colon; a path shorter than two characters throws and
            ' is caught below.
            drivePath = drivePath.Substring(0, 2)
            installPath = drivePath
        Catch ex As Exception
            ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSharePointInstallPath()", ex.Message)
            Return ""
        End Try
        Return installPath

    End Function

    ''' <summary>
    ''' Same loop as ReportGeneralSettings, writing outbound e-mail settings through
    ''' SaveEmailSettings, with Central Administration written last.
    ''' </summary>
    Private Sub ReportEmailSettings()

        On Error GoTo ErrHandler

        ReportProgress("Connecting to SharePoint...", 0)
        Dim spWebApplication As SPWebApplication
        Dim spWebAppCol As SPWebApplicationCollection
        spWebAppCol = SPWebService.ContentService.WebApplications
        _totalCount = spWebAppCol.Count
        _processedCount = 0
        If Not spWebAppCol Is Nothing Then
            For Each spWebApplication In spWebAppCol
                If ShouldCancel() Then Exit Sub
                _processedCount += 1
                If _totalCount = 0 Then
                    _totalCount = 1
                End If
                SaveEmailSettings(spWebApplication)

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
            Next

            ' Write Central Administration Site also.
            spWebApplication = Nothing
            spWebApplication = SPAdministrationWebApplication.Local
            SaveEmailSettings(spWebApplication)
            spWebAppCol = Nothing
        End If

        Exit Sub

ErrHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationEmailSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row with a web application's sender and reply-to addresses and, when present, the
    ''' server hosting its outbound mail service instance.
    ''' </summary>
    Private Sub SaveEmailSettings(ByVal spWebApplication As SPWebApplication)

        On Error GoTo ErrorHandler

        Dim isFirstTime As Boolean = False
        Dim row As DataRow
        If Not spWebApplication Is Nothing Then
            row = _reportTable.NewRow()
            If spWebApplication.IsAdministrationWebApplication Then
                Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                row("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApplication.GetResponseUri(zone).ToString)
            Else
                row("Web Application") = spWebApplication.Name
            End If

            row("From Address") = spWebApplication.OutboundMailSenderAddress
            row("Reply To Address") = spWebApplication.OutboundMailReplyToAddress

            Dim spoutBoundMailServiceInstance As SPOutboundMailServiceInstance = spWebApplication.OutboundMailServiceInstance
            ' With no outbound mail service instance, the SMTP server column is left unset instead
            ' of raising an error.
            If spoutBoundMailServiceInstance IsNot Nothing Then
                row("Outbound SMTP Server") = spoutBoundMailServiceInstance.Server.Name
            End If

            _reportTable.Rows.Add(row)
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If isFirstTime = False Then
                ReportProgress("Retrieving " + ReportName + " information for '" + spWebApplication.Name + "'", 0)
                isFirstTime = True
            End If
            ' The row is released only after Update and the progress message, which is the reverse
            ' of the order in the other Save methods and has no effect on the output.
            row = Nothing
        End If
        Exit Sub

ErrorHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationEmailSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Read by every Report* loop to raise marquee updates; Get returns the _statusUpdateSource
    ''' field.
    ''' </summary>
    Public Property StatusUpdateSource() As TaskRunnerStatusUpdateEventSource

        Get

            Return _statusUpdateSource

        End Get

        Set(ByVal value As TaskRunnerStatusUpdateEventSource)

        End Set

    End Property

    ''' <summary>
    ''' Same loop as the other Report* methods, but SaveContentDatabases writes one row per content
    ''' database rather than one per application.
    ''' </summary>
    Private Sub ReportContentDatabases()

        On Error GoTo ErrHandler

        ReportProgress("Connecting to SharePoint...", 0)

        Dim spWebApplication As SPWebApplication
        Dim spWebAppCol As SPWebApplicationCollection
        spWebAppCol = SPWebService.ContentService.WebApplications
        _totalCount = spWebAppCol.Count
        _processedCount = 0

        If Not spWebAppCol Is Nothing Then
            For Each spWebApplication In spWebAppCol
                If ShouldCancel() Then Exit Sub
                _processedCount += 1

                If _totalCount = 0 Then
                    _totalCount = 1
                End If

                SaveContentDatabases(spWebApplication)

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
            Next

            ' Write Central Administration Site also.
            spWebApplication = Nothing
            spWebApplication = SPAdministrationWebApplication.Local
            SaveContentDatabases(spWebApplication)

            spWebApplication = Nothing
            spWebAppCol = Nothing
        End If

        Exit Sub

ErrHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationContentDatabaseInformation()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row for each content database of a web application, repeating the application's
    ''' name on every row.
    ''' </summary>
    Private Sub SaveContentDatabases(ByVal spWebApplication As SPWebApplication)

        On Error GoTo ErrorHandler

        If Not spWebApplication Is Nothing Then
            ' ULong.MaxValue serves as a marker compared against DiskSizeRequired; that value, or
            ' 0, leaves the backup size column unset.
            Dim noQuota As ULong = ULong.MaxValue
            Dim contentDatabases As SPContentDatabaseCollection = spWebApplication.ContentDatabases
            Dim spContentDBObject As SPContentDatabase
            Dim diskSizeRequired As ULong
            ' Declared outside the loop, so the progress message is sent only for the first
            ' database of each application.
            Dim isFirstTime As Boolean = False

            For Each spContentDBObject In contentDatabases

                diskSizeRequired = 0
                Dim row As DataRow = _reportTable.NewRow()

                If spWebApplication.IsAdministrationWebApplication Then
                    Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                    row("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApplication.GetResponseUri(zone).ToString)
                Else
                    row("Web Application") = spWebApplication.Name
                End If

                row("Database Name") = spContentDBObject.Name
                row("Database Status") = spContentDBObject.Status.ToString
                row("Database Server") = spContentDBObject.Server
                row("Current Number of Sites") = spContentDBObject.CurrentSiteCount
                row("Site Level Warning") = spContentDBObject.WarningSiteCount
                row("Maximum Number of Sites") = spContentDBObject.MaximumSiteCount
                diskSizeRequired = spContentDBObject.DiskSizeRequired

                ' Not binds tighter than And, so this reads (size is not the marker) And (size is
                ' not 0).
                If Not (diskSizeRequired = noQuota) And Not (diskSizeRequired = 0) Then
                    ' Bytes become megabytes rounded to two places through a formatted string:
                    ' 157286400 gives 150 then "150.00" then 150.0, and 524288 gives ".50" then
                    ' 0.5.
                    row("Disk Size Required For Backup (in MB)") = CDbl(Format(diskSizeRequired / 1048576, "#.00"))
                End If

                _reportTable.Rows.Add(row)
                If Not row Is Nothing Then
                    row = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If isFirstTime = False Then
                    ReportProgress("Retrieving " + ReportName + " information for '" + spWebApplication.Name + "'", 0)
                    isFirstTime = True
                End If
            Next
            contentDatabases = Nothing
        End If
        Exit Sub

ErrorHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationContentDatabaseInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Same loop again, writing data retrieval settings through SaveDataRetrievalSettings, with
    ''' Central Administration last.
    ''' </summary>
    Private Sub ReportDataRetrievalSettings()

        On Error GoTo ErrHandler

        ReportProgress("Connecting to SharePoint...", 0)
        Dim spWebApplication As SPWebApplication
        Dim spWebAppCol As SPWebApplicationCollection
        spWebAppCol = SPWebService.ContentService.WebApplications
        _totalCount = spWebAppCol.Count
        _processedCount = 0
        If Not spWebAppCol Is Nothing Then

            For Each spWebApplication In spWebAppCol
                If ShouldCancel() Then Exit Sub
                _processedCount += 1

                If _totalCount = 0 Then
                    _totalCount = 1
                End If

                SaveDataRetrievalSettings(spWebApplication)

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
            Next

            ' Write Central Administration Site also.
            spWebApplication = Nothing
            spWebApplication = SPAdministrationWebApplication.Local

            SaveDataRetrievalSettings(spWebApplication)

            spWebApplication = Nothing
            spWebAppCol = Nothing
        End If

        Exit Sub

ErrHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationDataRetrievalSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes one row with a web application's data retrieval settings, with its OLE DB provider
    ''' list joined into a single text column.
    ''' </summary>
    Private Sub SaveDataRetrievalSettings(ByVal spWebApplication As SPWebApplication)

        On Error GoTo ErrorHandler

        If Not spWebApplication Is Nothing Then
            Dim i As Integer
            Dim WebAppProviders As Integer
            WebAppProviders = spWebApplication.DataRetrievalProvider.OleDbProviders.Count
            Dim dataRetrevealServices As String = ""
            ' Each provider is appended with ", " after it, so providers A and B build "A, B, ".
            For i = 0 To WebAppProviders - 1
                dataRetrevealServices = dataRetrevealServices & spWebApplication.DataRetrievalProvider.OleDbProviders(i) & ", "
            Next i
            If dataRetrevealServices.EndsWith(", ") Then
                ' Mid is 1-based, so keeping Len minus 2 characters drops the trailing separator,
                ' turning "A, B, " into "A, B"; with no providers the text stays "".
                dataRetrevealServices = Mid(dataRetrevealServices, 1, Len(dataRetrevealServices) - 2)
            End If

            Dim row As DataRow = _reportTable.NewRow()
            Dim isFirstTime As Boolean = False

            If spWebApplication.IsAdministrationWebApplication Then
                Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_targetUrl)
                row("Web Application") = CommonFunctions2.GetCentralAdminName2(spWebApplication.GetResponseUri(zone).ToString)
            Else
                row("Web Application") = spWebApplication.Name
            End If

            row("Inherit Central Administration Application Settings") = spWebApplication.InheritDataRetrievalSettings
            row("Data Retrieval Services") = dataRetrevealServices
            ' The response size limit is stored as a Double in the KB column.
            row("Limit Response Size (in KB)") = CDbl(spWebApplication.DataRetrievalProvider.MaximumResponseSize)
            row("Data Source Time-out (in secs)") = spWebApplication.DataRetrievalProvider.RequestTimeout
            row("Services Enabled") = spWebApplication.DataRetrievalProvider.Enabled
            row("Update Support Enabled") = spWebApplication.DataRetrievalProvider.UpdateAllowed

            _reportTable.Rows.Add(row)
            If Not row Is Nothing Then
                row = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If isFirstTime = False Then
                ReportProgress("Retrieving " + ReportName + " information for '" + spWebApplication.Name + "'", 0)
                isFirstTime = True
            End If
        End If
        Exit Sub

ErrorHandler:
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteWebApplicationDataRetrievalSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

    ''' <summary>
    ''' Same loop as the other Report* methods, handing each web application and then Central
    ''' Administration to SaveUserPermissions.
    ''' </summary>
    Private Sub ReportUserPermissions()

        On Error GoTo ErrHandler

        ReportProgress("Connecting to SharePoint...", 0)
        Dim spWebApplication As SPWebApplication
        Dim spWebAppCol As SPWebApplicationCollection
        spWebAppCol = SPWebService.ContentService.WebApplications
        _totalCount = spWebAppCol.Count
        _processedCount = 0
        If Not spWebAppCol Is Nothing Then
            For Each spWebApplication In spWebAppCol
                If ShouldCancel() Then Exit Sub
                _processedCount += 1

                If _totalCount = 0 Then
                    _totalCount = 1
                End If
                SaveUserPermissions(spWebApplication)

                If Not String.IsNullOrEmpty(_marqueeText) Then
                    StatusUpdateSource.OnTaskRunnerMarquee(False)
                End If
            Next

            ' Write Central Administration Site also.
            spWebApplication = Nothing
            spWebApplication = SPAdministrationWebApplication.Local

            SaveUserPermissions(spWebApplication)

            spWebApplication = Nothing
            spWebAppCol = Nothing
        End If

        Exit Sub

ErrHandler:
        ' Failures raised inside SaveUserPermissions that it does not handle itself reach this
        ' handler; after logging, the next statement runs.
        ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationUserPermissionInformation()", Err.Number & vbTab & Err.Description & vbTab & spWebApplication.Name)
        Resume Next

    End Sub

End Class
