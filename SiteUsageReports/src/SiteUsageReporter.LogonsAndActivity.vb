Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    Dim _progressRowId As Integer

#Region "Site Logon User Information Report"

    'For Site Logon User details
    Private Sub ProcessIisLogFile(ByVal SPWebApplEntry As SPWebApplication, ByVal _CurrentLogfilePath As String, ByVal objIISLogParser As Object, ByVal WebappInstance As Integer)

        ' After a failure is logged, Resume Next continues with the statement after the failing
        ' one, so one bad record does not stop the rest of the file.
        On Error GoTo S_End

        Dim ReportStartSelectedDate As DateTime
        Dim ReportEndSelectedDate As DateTime

        Dim LogFileChangeTime As DateTime
        Dim LogFileParseStartDate As DateTime

        Dim IsParseAllowed As Boolean

        Dim numberOfMilliSecond As Double = 0
        Dim numberOfSecond As Double = 0
        Dim startTime As String
        Dim endTime As String
        Dim FileName As String
        IsParseAllowed = False
        Dim isOpeningLogFile As Boolean = False
        FileName = Mid(_CurrentLogfilePath, InStrRev(_CurrentLogfilePath, "\") + 1)

        'Check whether the request web application logfile is within  specified days or date range

        If Common.ReportDaysOptionSelected Then
            'Check whether use days range is modified or not
            If _isScheduledTask = False Then
                ' A changed days setting replaces _reportDays only outside a scheduled task.
                If Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
            End If

            LogFileChangeTime = System.DateTime.UtcNow
            LogFileParseStartDate = LogFileChangeTime.Date
            Dim logFileChangeDateTime As DateTime = System.IO.Directory.GetLastWriteTimeUtc(_CurrentLogfilePath)
            ' The difference is in whole days between today's UTC date and the file's last write
            ' date. For example, with _reportDays 7, a file written 7 days ago is parsed and one
            ' written 8 days ago is skipped.
            If LogFileParseStartDate.Subtract(logFileChangeDateTime.Date).Days <= _reportDays Then
                IsParseAllowed = True
            End If
        Else
            LogFileParseStartDate = System.IO.Directory.GetLastWriteTimeUtc(_CurrentLogfilePath)
            'check whether the current log file is within the specified date range or not
            If LogFileParseStartDate.Date >= Common.ReportStartDate And System.IO.Directory.GetLastWriteTimeUtc(_CurrentLogfilePath).Date <= Common.ReportEndDate Then
                IsParseAllowed = True
            End If
        End If

        'Process the default web application files only if the conditions matched
        If IsParseAllowed Then

            'Open the log file and write usage information to report table
            isOpeningLogFile = True
            _logParser.OpenLogFile(_CurrentLogfilePath, IISLog.IOMode.ForReading, "W3SVC", WebappInstance, "W3C Extended Log File Format")
            isOpeningLogFile = False
            ' The first record is read before the loop and the next one at the end of each pass,
            ' so AtEndOfLog is tested after every read.
            _logParser.ReadLogRecord()
            Do While IsParseAllowed AndAlso Not _logParser.AtEndOfLog And _cancelRequested

                Dim Username As String = ""
                Dim ProtocolStatus As String = ""
                Dim URIStem As String = ""
                Dim ServerName As String = ""
                Dim ClientIP As String = ""

                If _logParser.ProtocolStatus IsNot Nothing Then
                    If String.IsNullOrEmpty(_logParser.ProtocolStatus.ToString()) = False Then
                        ProtocolStatus = _logParser.ProtocolStatus
                    End If

                    'Fetch and filter the details which got return code 200 only
                    If String.IsNullOrEmpty(ProtocolStatus) = False And ProtocolStatus = "200" Then
                        'Get the information about the user name ,URL,server name and clientIP

                        If _logParser.UserName IsNot Nothing Then
                            Username = _logParser.UserName
                        End If

                        If _logParser.URIStem IsNot Nothing Then
                            URIStem = _logParser.URIStem.ToString()
                        End If

                        If _logParser.ServerName IsNot Nothing Then
                            ServerName = _logParser.ServerName.ToString()
                        End If

                        If _logParser.ClientIP IsNot Nothing Then
                            ClientIP = _logParser.ClientIP.ToString()
                        End If

                        ' A file that passes the file-level date check can still hold entries
                        ' outside the range, so each entry is filtered again on its own date.
                        Dim ReadDateTime As DateTime = _logParser.DateTime
                        Dim ReadDate As Date = ReadDateTime.Date

                        'Do more filteration based on the selected CreatedDate of the log time log date range or specified days range
                        If Common.ReportDaysOptionSelected Then

                            LogFileChangeTime = System.DateTime.UtcNow
                            LogFileParseStartDate = LogFileChangeTime.Date

                            ' Add log information to report ,if the create Date(File writtendate) of the access log is within the specifed days range
                            If LogFileParseStartDate.Subtract(ReadDate).Days <= _reportDays Then
                                ' The same local time is passed as both date and time. The writer
                                ' takes the date part of one and the time part of the other.
                                ' ToLocalTime treats a value of unspecified kind as UTC.
                                ProcessWebApplicationSites(ServerName, ClientIP, URIStem, Username, ReadDateTime.ToLocalTime(), ReadDateTime.ToLocalTime(), ProtocolStatus)
                            End If
                        Else
                            'Add log information to report ,if the create Date(File writtendate) of the access log is within the specifed date range
                            If ReadDate >= Common.ReportStartDate And ReadDate <= Common.ReportEndDate Then
                                ProcessWebApplicationSites(ServerName, ClientIP, URIStem, Username, ReadDateTime.ToLocalTime(), ReadDateTime.ToLocalTime(), ProtocolStatus)
                            End If
                        End If
                    End If

                End If

                _logParser.ReadLogRecord()

            Loop
            _logParser.CloseLogFiles(IISLog.IOMode.ForReading)
        End If

        Exit Sub
S_End:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessFile()", Err.Number & vbTab & Err.Description & vbTab)
        ' A file that cannot be opened is skipped rather than read.
        If isOpeningLogFile Then IsParseAllowed = False
        Resume Next
    End Sub

    ''' <summary>
    ''' This is called once per accepted log record. Scope 1 walks every web of every site
    ''' collection in the web application holding _siteUrl. Any other scope uses only the web at
    ''' _siteUrl.
    ''' </summary>
    Private Sub ProcessWebApplicationSites(ByVal ServerName As String, ByVal ClientIP As String, ByVal URIStem As String, ByVal UserName As String, ByVal LogonDate As DateTime, ByVal LogonTime As DateTime, ByVal ProtocolStatus As String)

        On Error GoTo S_End
        Dim WebApplEntry As SPWebApplication
        Dim SiteCollectionSitesReader As SPSiteCollection
        Dim SPSiteEntry As SPSite
        Dim SPWebCollection As SPWebCollection
        Dim SPWeb As SPWeb = Nothing

        If _reportScope = 1 Then

            WebApplEntry = SPWebApplication.Lookup(New Uri(_siteUrl))
            If WebApplEntry IsNot Nothing Then

                SiteCollectionSitesReader = WebApplEntry.Sites

                _processedCount2 = 0

                For Each SPSiteEntry In SiteCollectionSitesReader

                    SPWebCollection = SPSiteEntry.AllWebs

                    ' Webs taken from AllWebs are opened for this loop, so each one is disposed
                    ' once its row has been written.
                    For Each SPWeb In SPWebCollection
                        CheckSitePermission2(SPWeb)

                        WriteSiteLogonUsers(SPWeb, ServerName, ClientIP, URIStem, UserName, LogonDate, LogonTime, ProtocolStatus)

                        If SPWeb IsNot Nothing Then
                            SPWeb.Close()
                            SPWeb.Dispose()
                            SPWeb = Nothing
                        End If
                    Next
                    SPSiteEntry.Dispose()
                Next

                WebApplEntry = Nothing

            End If
        Else

            SPWeb = New SPSite(_siteUrl).OpenWeb()
            CheckSitePermission2(SPWeb)

            WriteSiteLogonUsers(SPWeb, ServerName, ClientIP, URIStem, UserName, LogonDate, LogonTime, ProtocolStatus)

            If SPWeb IsNot Nothing Then
                SPWeb.Site.Dispose()
                SPWeb.Close()
                SPWeb.Dispose()
                SPWeb = Nothing
            End If

        End If


        System.GC.Collect()

        Exit Sub
S_End:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteLogonUsersInformation()", Err.Number & vbTab & Err.Description & vbTab & If(SPWeb IsNot Nothing, SPWeb.Url, ""))
        Resume Next
    End Sub

    ''' <summary>
    ''' A row is written when the record's decoded URI stem starts with the root folder URL of any
    ''' list in this web. Only the first matching list counts, so a web gets at most one row per
    ''' record. Subwebs follow for scope 2; scope 1 already walks every web through AllWebs.
    ''' </summary>
    Private Sub WriteSiteLogonUsers(ByVal SPWeb As SPWeb, ByVal ServerName As String, ByVal ClientIP As String, ByVal URIStem As String, ByVal Username As String, ByVal LogonDate As DateTime, ByVal LogonTime As DateTime, ByVal ProtocolStatus As String)

        On Error GoTo S_End

        Dim SPSubWebCollection As SPWebCollection 'SPSubWebEntry collection
        Dim sharePointSubWebEntry As SPWeb 'SPSubWeb Instance to iterate the site collections
        Dim writeFileName As Boolean

        If SPWeb IsNot Nothing Then

            'Check with account type to check for access while administering
            If CommonFunctions2.IsValidUrl(SPWeb.Url, _isScheduledTask, False, Nothing) Then

                'Initialize whether the file needs to be written to the file
                writeFileName = False

                'check whether the given web URL is present in from the weblogs of web application.
                For Each SPListInstance As SPList In SPWeb.Lists
                    ' UrlDecode turns escapes such as %20 into the characters used in list URLs.
                    ' For example, "/sites/a/Shared%20Documents/x.docx" decodes to
                    ' "/sites/a/Shared Documents/x.docx", which lies under the list root
                    ' "/sites/a/Shared Documents" ("/sites/a/Shared Documents2" does not). The
                    ' match is case-sensitive.
                    If (((System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(URIStem, True))) & "/").StartsWith(SPListInstance.RootFolder.ServerRelativeUrl & "/") = True)) Then
                        writeFileName = True
                        Exit For
                    End If
                Next

                'Write to the File only if the given web Url is present in the web application logs.
                If writeFileName = True Then

                    Dim row As DataRow = Nothing
                    'create a newly instantiated datarow
                    row = _reportTable.NewRow()

                    row.Item("Web URL") = SPWeb.Url
                    row.Item("Web Title") = SPWeb.Title

                    If Not (IsDBNull(Username)) Then
                        row.Item("User name") = Username
                    End If

                    If Not (IsDBNull(LogonDate)) Then
                        row.Item("Logon Date") = LogonDate.ToShortDateString()
                    End If

                    If Not (IsDBNull(LogonTime)) Then
                        row.Item("Logon Time") = LogonTime.ToLongTimeString()
                    End If

                    If Not (IsDBNull(ServerName)) Then
                        row.Item("Front-end Web Server") = ServerName
                    End If

                    If Not (IsDBNull(ClientIP)) Then
                        row.Item("Client IP") = ClientIP
                    End If

                    'add the newly created row to the datatable
                    _reportTable.Rows.Add(row)
                    'Update the table with new rows
                    _reportAdapter.Update(_reportTable)
                    ' Update has already accepted the row, so Clear only drops the local copy and
                    ' sends no delete. The table never holds more than one pending row.
                    _reportTable.Rows.Clear()

                    If row IsNot Nothing Then
                        row = Nothing
                    End If
                End If

                'Iterate the sub sites to get the the site logon user details
                If _reportScope = 2 Then

                    ' GetSubwebsForCurrentUser returns only the subwebs the running account can
                    ' reach.
                    SPSubWebCollection = SPWeb.GetSubwebsForCurrentUser

                    For Each sharePointSubWebEntry In SPSubWebCollection
                        CheckSitePermission2(sharePointSubWebEntry)
                        WriteSiteLogonUsers(sharePointSubWebEntry, ServerName, ClientIP, URIStem, Username, LogonDate, LogonTime, ProtocolStatus)
                        sharePointSubWebEntry.Dispose()
                    Next
                    SPSubWebCollection = Nothing

                End If
            End If
        End If

        Exit Sub
S_End:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteLogonUsersInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & SPWeb.Url)
        Resume Next
    End Sub
#End Region


#Region "Site Activity Report"

    Private Sub GetAllLists()
        Dim siteWeb As SPWeb = Nothing
        Dim listUrlsByWeb As New Hashtable
        Try
            siteWeb = (New SPSite(_siteUrl)).OpenWeb
            EnumerateLists(siteWeb, listUrlsByWeb)
        Catch ex As System.Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAllLists()", ex.Message)
        Finally
            If siteWeb IsNot Nothing Then
                siteWeb.Site.Dispose()
                siteWeb.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This maps each web URL to its list root URLs joined by "|", in reverse enumeration order.
    ''' For example, lists "/a/L1" then "/a/L2" give "/a/L2|/a/L1". A web with no lists is not
    ''' added, but its subwebs are still walked.
    ''' </summary>
    Private Sub EnumerateLists(ByVal web As SPWeb, ByRef listdocument_listitem_collection As Hashtable)
        Dim listitemurl As String = ""
        Try
            If web.Lists.Count > 0 Then
                For Each list As SPList In web.Lists
                    listitemurl = list.RootFolder.ServerRelativeUrl + "|" + listitemurl
                Next
                ' The first list appended leaves a trailing "|", which is removed here.
                If listitemurl.EndsWith("|") Then
                    listitemurl = listitemurl.Remove(listitemurl.LastIndexOf("|"), 1)
                End If
                If listdocument_listitem_collection IsNot Nothing Then
                    ' Hashtable.Add throws on a key that is already present. The Catch then skips
                    ' the rest of this web, including its subwebs.
                    listdocument_listitem_collection.Add(web.Url, listitemurl)
                End If
            End If
            If web.Webs.Count > 0 Then
                For Each subWeb As SPWeb In web.Webs
                    EnumerateLists(subWeb, listdocument_listitem_collection)
                    subWeb.Dispose()
                Next
            End If
        Catch ex As System.Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateLists()", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' This writes one activity row for this web, then recurses into reachable subwebs for scopes 1
    ''' and 2. Cancellation is checked before each subweb.
    ''' </summary>
    Private Sub WriteSiteActivities(ByVal SPWeb As SPWeb)

        On Error GoTo S_End

        Dim SPSubWebCollection As SPWebCollection 'SPSubWebEntry collection
        Dim sharePointSubWebEntry As SPWeb 'SPSubWeb Instance to iterate the site collections

        If SPWeb IsNot Nothing Then

            If CommonFunctions2.IsValidUrl(SPWeb.Url, _isScheduledTask, False, Nothing) Then

                GetSiteActivities(SPWeb, ActivityKind.ParentWeb)
                'Iterate the sub sites to get their document and item activity details.
                If _reportScope = 2 Or _reportScope = 1 Then
                    SPSubWebCollection = SPWeb.GetSubwebsForCurrentUser
                    For Each sharePointSubWebEntry In SPSubWebCollection
                        If NeedToCancelReportDataCollection2() Then Exit Sub
                        CheckSitePermission2(sharePointSubWebEntry)
                        TaskRunnerEvents.OnTaskRunnerMarquee(True)
                        WriteSiteActivities(sharePointSubWebEntry)
                        sharePointSubWebEntry.Dispose()
                    Next
                    SPSubWebCollection = Nothing
                End If
            End If
        End If

        Exit Sub
S_End:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteActivityInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & SPWeb.Url)
        Resume Next
    End Sub


    'Method to Write the information related to Site activity details into DB
    Private Sub GetSiteActivities(ByVal SPWeb As SPWeb, ByVal listActivityStatus As ActivityKind)

        On Error GoTo S_End
        Dim firstTransaction As String
        Dim firstUserName As String
        Dim lastTransaction As String
        Dim lastUserName As String
        Dim author As String
        Dim editor As String

        ' One table maps display name to login name and the other maps user ID to login name.
        Dim _SPBuiltInUserCollection As New Hashtable
        Dim _SiteCollectionUserCollection As New Hashtable

        'Iterate the Users in the Site Collection and add it to the Dictionary
        For Each _SPUserEntry As SPUser In SPWeb.SiteUsers
            'Iterate the Users in the Site Collection to Verify the Presence of the obtained Login name of the User
            If Not _SPBuiltInUserCollection.Contains(_SPUserEntry.Name) Then
                _SPBuiltInUserCollection.Add(_SPUserEntry.Name, _SPUserEntry.LoginName)
            End If

            If Not _SiteCollectionUserCollection.Contains(_SPUserEntry.ID) Then
                _SiteCollectionUserCollection.Add(_SPUserEntry.ID, _SPUserEntry.LoginName)
            End If
        Next

        'First and Last Activity Details
        GetFirstAndLastActivity(SPWeb, _SPBuiltInUserCollection, _SiteCollectionUserCollection)

        _SPBuiltInUserCollection = Nothing
        _SiteCollectionUserCollection = Nothing

        Exit Sub
S_End:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteActivities()", Err.Number & vbTab & Err.Description & vbTab & SPWeb.Url)
        Resume Next

    End Sub

    ''' <summary>
    ''' This produces one row per web with its first and last logged change. The row is saved even
    ''' when there are no changes, with only URL and title filled.
    ''' </summary>
    Private Sub GetFirstAndLastActivity(ByVal SPWeb As SPWeb, ByVal _SPBuiltInUserCollection As Hashtable, ByVal _SiteCollectionUserCollection As Hashtable)

        Dim _SPChangeQuery As SPChangeQuery = Nothing
        Dim SPChangesCollection As SPChangeCollection = Nothing
        Dim lastTransaction As String = ""
        Dim lastUserName As String = ""
        Dim _ActivityTable As New DataTable
        Dim author As String = ""
        Dim editor As String = ""
        Dim transaction As String = ""
        Dim userName As String = ""
        Dim SPChangeToken As SPChangeToken
        Dim SPChangeTokenEnd As SPChangeToken
        Dim _FirstChange As SPChange
        Dim _LastChange As SPChange
        Dim _ChangesPresent As Boolean
        Dim _ChangesCount As Integer
        Dim row As DataRow

        Try
            _FirstChange = Nothing
            _LastChange = Nothing
            _ChangesCount = 0
            SPChangeToken = Nothing
            SPChangeTokenEnd = Nothing
            row = Nothing
            _ChangesCount = 0

            'Create Change Token for Fetching the Change Logs
            _ChangesPresent = BuildChangeQuery(SPWeb, ActivityKind.ParentWeb, SPChangeToken, SPChangeTokenEnd, _SPChangeQuery)

            row = _reportTable.NewRow()
            row.Item("web URL") = SPWeb.Url
            row.Item("web Title") = SPWeb.Title

            'If Change Query is assigned
            If _ChangesPresent Then
                SPChangesCollection = SPWeb.GetChanges(_SPChangeQuery)
                'Checking only for the validity of Parent Web
                If SPChangesCollection IsNot Nothing Then
                    If SPChangesCollection.Count > 0 Then
                        'Get First Activity Date from the change log returned

                        Dim _FirstActivityDate As DateTime = CommonFunctions.GetFirstChangeTime(SPChangesCollection)

                        'Set the First Activity Date value to the database
                        If (Common.ChangeLogReportsDataAvailableSinceDate = Nothing And _FirstActivityDate <> Nothing) Then
                            Common.ChangeLogReportsDataAvailableSinceDate = _FirstActivityDate
                        ElseIf (Common.ChangeLogReportsDataAvailableSinceDate <> Nothing And _FirstActivityDate <> Nothing) Then
                            If (_FirstActivityDate < Common.ChangeLogReportsDataAvailableSinceDate) Then
                                Common.ChangeLogReportsDataAvailableSinceDate = _FirstActivityDate
                            End If
                        End If

                        _ChangesCount += SPChangesCollection.Count
                        ' Index 0 of the first batch is taken as the first activity.
                        _FirstChange = SPChangesCollection(0)

                        If SPChangesCollection.Count = 1 Then
                            'Set _LastChange with the first change as there is only one single change record
                            _LastChange = _FirstChange
                        Else
                            'Set the start token of the Change Query to the last token of the previous batch
                            _SPChangeQuery.ChangeTokenStart = SPChangesCollection.LastChangeToken
                            Do

                                ' A batch smaller than FetchLimit is treated as the final one,
                                ' and its last entry becomes the last activity.
                                If SPChangesCollection.Count < _SPChangeQuery.FetchLimit Then

                                    ' _ChangesCount holds the size of the current batch, so
                                    ' _ChangesCount - 1 is its last index. For example, a first
                                    ' batch of 40 changes gives _ChangesCount 40 and takes the
                                    ' change at index 39.
                                    _LastChange = SPChangesCollection(_ChangesCount - 1)

                                    Exit Do

                                Else

                                    _LastChange = SPChangesCollection(SPChangesCollection.Count - 1)
                                    SPChangesCollection = SPWeb.GetChanges(_SPChangeQuery)
                                    _ChangesCount = SPChangesCollection.Count
                                    ' Moving the start token to this batch's last token makes the
                                    ' next GetChanges call continue after it. The loop ends when a
                                    ' batch comes back empty.
                                    _SPChangeQuery.ChangeTokenStart = SPChangesCollection.LastChangeToken

                                    If _ChangesCount > 0 Then
                                        'Reset the variables
                                        _LastChange = SPChangesCollection(_ChangesCount - 1)
                                    End If
                                End If

                            Loop While _ChangesCount > 0
                        End If

                        If _FirstChange IsNot Nothing Then

                            row.Item("First Activity Date") = _FirstChange.Time.ToLocalTime()

                            If _FirstChange.ChangeType <> SPChangeType.Delete Then
                                'Get the details of the change
                                CommonFunctions2.GetSPChangeDetails(SPWeb, _FirstChange, Nothing, author, editor, userName, transaction)

                                If String.IsNullOrEmpty(transaction) = False Then
                                    row.Item("First Activity - Transaction") = transaction
                                End If

                                If String.IsNullOrEmpty(userName) = False Then

                                    If _SPBuiltInUserCollection.ContainsKey(userName) Then
                                        userName = CType(_SPBuiltInUserCollection(userName), String)
                                    End If
                                    row.Item("First Activity - User Name") = userName

                                End If
                            End If
                        End If

                        ' With exactly one change, transaction and userName still hold the first
                        ' change's details, so the last-activity columns repeat them. They stay
                        ' empty if that change was a Delete.
                        If _ChangesCount <> 1 Then
                            author = ""
                            editor = ""
                            userName = ""
                            transaction = ""
                            If _LastChange IsNot Nothing Then
                                CommonFunctions2.GetSPChangeDetails(SPWeb, _LastChange, Nothing, author, editor, userName, transaction)
                            End If
                        End If

                        row.Item("Last Activity Date") = (_LastChange.Time).ToLocalTime()

                        If String.IsNullOrEmpty(transaction) = False Then
                            row.Item("Last Activity - Transaction") = transaction
                        End If
                        If String.IsNullOrEmpty(userName) = False Then
                            ' A user name matching a site user's display name is replaced by that
                            ' user's login name. Otherwise it is written as returned.
                            If _SPBuiltInUserCollection.ContainsKey(userName) Then
                                userName = CType(_SPBuiltInUserCollection(userName), String)
                            End If

                            row.Item("Last Activity - User Name") = userName

                        End If
                        _FirstChange = Nothing

                        _LastChange = Nothing

                        SPChangesCollection = Nothing
                    End If
                End If
            End If

            'Write to the DB only if the given web Url is present in the Logs.
            _reportTable.Rows.Add(row)
            'Update the table with new rows
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            Dim isMessageShown As Boolean = False
            If isMessageShown = False Then
                UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & SPWeb.Title & "'", _progressRowId)
                isMessageShown = True
            End If

            row = Nothing

        Catch ex As System.Exception
            ' Unlike the On Error handlers, this Catch abandons the rest of the web's row once a
            ' step fails.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFirstAndLastActivity()", Err.Number & vbTab & Err.Description, SPWeb.Url)
        End Try
    End Sub
#End Region
End Class
