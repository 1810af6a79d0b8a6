' Collects farm-wide web application settings (outbound e-mail, managed paths, content databases
' and data retrieval settings) into rows of the report table. Each Report method walks the content
' service's web applications, checking IsCancelled before each one, and then reports the local
' central administration web application. Each web application goes to a matching Write method,
' which fills rows of the shared _reportTable, saves them through _reportAdapter.Update and clears
' the table. Errors are logged and skipped with On Error and Resume Next. Helpers read a time zone
' name from the farm's timezone.xml, on the drive found through the IIS metabase.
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
    ''' <summary>
    ''' Only uses waInstance and the zone found from _siteUrl to put the web application's response
    ''' URL into the log entry. For example, a tzIndex of 13 selects the child whose ID is '13' and
    ''' returns that child's Name attribute.
    ''' </summary>
    Private Function GetTimeZoneName(ByVal tzIndex As Int16, ByVal farmPath As String, ByVal waInstance As SPWebApplication) As String
        Dim xmldoc As New XmlDataDocument()
        Dim urlZone As SPUrlZone

        urlZone = CommonFunctions.FindUrlZone(_siteUrl)
        Try
            Dim timeZoneNodes As XmlNodeList

            ' The file path is the drive from GetSharePointInstallPath2 plus the folder for the
            ' farm's major version. An empty farmPath makes the path relative.
            xmldoc.Load(farmPath & "\Program Files\Common Files\Microsoft Shared\web server extensions\" & SPFarm.Local.BuildVersion.Major.ToString & "\CONFIG\timezone.xml")
            ' GetElementsByTagName searches the whole document, so only the first TimeZones
            ' element found is used. If there is none, xmlp is Nothing and the SelectSingleNode
            ' call below fails into the Catch.
            timeZoneNodes = xmldoc.DocumentElement.GetElementsByTagName("TimeZones")

            Dim xmlp As XmlNode
            xmlp = timeZoneNodes(0)
            Dim child As XmlNode
            ' tzIndex is the ID attribute of one of the first TimeZones element's children. Any
            ' failure, including an ID no child has, is logged and gives "".
            child = xmlp.SelectSingleNode("*[@ID='" & tzIndex & "']")
            Return child.Attributes.Item("Name").Value

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetTimeZone()", ex.Message & " - " & waInstance.GetResponseUri(urlZone).ToString)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Binds through ADSI to the _vti_adm virtual directory of the central administration IIS site
    ''' for the zone found from _siteUrl. It reads that directory's physical Path and returns its
    ''' first two characters, so "D:\Program Files\..." gives "D:". On any failure it logs and
    ''' returns "".
    ''' </summary>
    Private Function GetSharePointInstallPath2() As String
        Try
            Dim obj As Object
            Dim ipaf As String
            Dim urlZone As SPUrlZone

            urlZone = CommonFunctions.FindUrlZone(_siteUrl)
            ' The IIS site number is the PreferredInstanceId of central administration's IIS
            ' settings for that zone. If central administration has no settings for the zone, the
            ' lookup throws and ends in the Catch.
            obj = GetObject("IIS://" & Environment.MachineName & "/w3svc/" & _
            SPAdministrationWebApplication.Local.IisSettings(urlZone).PreferredInstanceId.ToString & _
            "/ROOT/_vti_adm")
            ipaf = obj.Get("Path")
            ' A Path shorter than two characters makes Substring throw, which is caught below.
            ipaf = ipaf.Substring(0, 2)
            Return ipaf
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetSharePointInstallPath()", ex.Message)
        End Try
        Return ""
    End Function
#End Region

#Region "Web Application E-mail Settings"

    ''' <summary>
    ''' Writes one e-mail settings row per web application and adds central administration last. A
    ''' cancel returns before central administration is reported. If the collection is Nothing, no
    ''' row is written.
    ''' </summary>
    Private Sub ReportWebApplicationEmailSettings()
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
                WriteEmailSettingsToDb(waInstance)
            Next
            waInstance = Nothing
            ' Central administration is reported on its own after the loop, so its row always
            ' follows the others when the run is not cancelled.
            waInstance = SPAdministrationWebApplication.Local
            WriteEmailSettingsToDb(waInstance)
            waCollection = Nothing
        End If
        Exit Sub
' Resume Next goes back to the statement after the one that failed. An error on one web
' application is logged and the loop moves on.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetWebApplicationEmailSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & waInstance.Name)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds and saves a single row. A statement that fails is logged with the web application
    ''' name and execution continues, so the row can still be saved with that column unset.
    ''' </summary>
    Private Sub WriteEmailSettingsToDb(ByVal waInstance As SPWebApplication)
        On Error GoTo ErrorHandler
        Const FromAddress As String = "From Address"
        Const ReplyToAddress As String = "Reply To Address"
        Const OutboundSMTPServer As String = "Outbound SMTP Server"

        Dim isLoadedSummary As Boolean = False

        If Not waInstance Is Nothing Then
            Dim s2DB As DataRow
            s2DB = _reportTable.NewRow
            ' Central administration is named by passing its response URL for the _siteUrl zone to
            ' GetCentralAdminName2. Other web applications use Name.
            If waInstance.IsAdministrationWebApplication Then
                Dim urlzone As SPUrlZone
                urlzone = CommonFunctions.FindUrlZone(_siteUrl)
                s2DB("Web Application") = CommonFunctions2.GetCentralAdminName2(waInstance.GetResponseUri(urlzone).ToString)
            Else
                s2DB("Web Application") = waInstance.Name
            End If

            s2DB(FromAddress) = waInstance.OutboundMailSenderAddress
            s2DB(ReplyToAddress) = waInstance.OutboundMailReplyToAddress

            Dim outboundSMTPSettings As SPOutboundMailServiceInstance = waInstance.OutboundMailServiceInstance
            ' With no outbound mail service instance, the SMTP server column is left empty in the
            ' saved row.
            If Not outboundSMTPSettings Is Nothing Then
                s2DB(OutboundSMTPServer) = outboundSMTPSettings.Server.Name
            End If

            ' Update saves the row at once, and clearing afterwards keeps the in-memory table at
            ' no more than one row across web applications.
            _reportTable.Rows.Add(s2DB)
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            s2DB = Nothing

            ' The flag is local and starts False on every call, so this status message goes out
            ' once per web application, after its row is saved.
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

#Region "Web Application Managed Path"

    ''' <summary>
    ''' Uses the same traversal as the e-mail report: each web application, then central
    ''' administration, with cancellation checked before each.
    ''' </summary>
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

    ''' <summary>
    ''' Writes one row per managed path (prefix). A web application with no prefixes gives no rows
    ''' and no status message.
    ''' </summary>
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
                ' Every row repeats the collection's total, so three prefixes give three rows,
                ' each with "3".
                s2DB(NumberOfManagedPaths) = webapplicationPrefixColl.Count.ToString
                ' A prefix named "sites" is shown as "/sites", and a prefix with an empty name is
                ' shown as "/".
                s2DB(ManagedPathName) = "/" & webApplicationPrefix.Name
                s2DB(ManagedPathType) = webApplicationPrefix.PrefixType.ToString
                _reportTable.Rows.Add(s2DB)
                s2DB = Nothing
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                ' Sent after the first prefix row is saved, once per call.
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

    ''' <summary>
    ''' Reports content databases for each web application and then for central administration. It
    ''' stops without central administration if cancelled.
    ''' </summary>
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


    ''' <summary>
    ''' Writes one row per content database of the web application. A failing statement is logged
    ''' and skipped, so that row may still be saved with gaps.
    ''' </summary>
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

            ' The largest ULong value, used only in the size comparison below.
            Dsrequired = &HFFFFFFFFFFFFFFFFUL
            webApplicationDBs = waInstance.ContentDatabases

            For Each webApplicationDB As SPContentDatabase In webApplicationDBs
                DiskSizeRequired = 0
                Dim s2DB As DataRow
                s2DB = _reportTable.NewRow

                ' The web application name is worked out again for each database row.
                If waInstance.IsAdministrationWebApplication Then
                    s2DB(WebApplication) = CommonFunctions2.GetCentralAdminName2(waInstance.GetResponseUri(urlZone).ToString)
                Else
                    s2DB(WebApplication) = waInstance.Name
                End If

                s2DB(DatabaseName) = webApplicationDB.Name
                s2DB(DatabaseStatus) = webApplicationDB.Status.ToString
                s2DB(DatabaseServer) = webApplicationDB.Server
                ' Flags are stored as the strings "Yes" or "No", not as Booleans.
                s2DB(ExistsInFarm) = IIf(webApplicationDB.ExistsInFarm, "Yes", "No")
                s2DB(AttachedToFarm) = IIf(webApplicationDB.IsAttachedToFarm, "Yes", "No")
                s2DB(CurrentNumberOfSites) = webApplicationDB.CurrentSiteCount
                s2DB(SiteLevelWarning) = webApplicationDB.WarningSiteCount
                s2DB(MaximumNumberOfSites) = webApplicationDB.MaximumSiteCount
                DiskSizeRequired = webApplicationDB.DiskSizeRequired
                ' A size equal to the all-ones maximum or to zero leaves the column empty.
                ' Otherwise bytes are divided by 1048576 and rounded to two decimals through
                ' Format, so 1572864 gives 1.5 and 5242880 gives 5.
                If DiskSizeRequired <> Dsrequired And DiskSizeRequired <> 0 Then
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

    ''' <summary>
    ''' Uses the same traversal for data retrieval settings: each web application goes to
    ''' WriteDataRetrievalSettings, then central administration, and a cancel ends the run early.
    ''' </summary>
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
