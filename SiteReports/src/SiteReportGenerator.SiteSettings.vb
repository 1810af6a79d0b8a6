' Builds site-settings, site-security and content-type report rows for SharePoint webs, and
' computes a web's storage size by querying its content databases directly. Each Collect routine
' resolves its target from _targetUrl. When _reportScope is 1 it walks every site collection of
' the web application and hands each root web to a Write routine; otherwise it opens the single
' target web. The Write routines add rows to the shared _reportTable, save them through
' _reportAdapter, and recurse through GetSubwebsForCurrentUser when _reportScope is 1 or 2.
' CalculateWebSize builds a WebID filter with GetSiteGuidList and GetSubSitesGUID, then sums
' document and version sizes across the web application's content databases. Most routines log
' errors through On Error handlers that resume at the next statement, so a failing step is skipped
' and the run goes on.
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region "Declaration"
    ''' <summary>
    ''' Denominator of the progress percentage in CollectSiteSecurity. It is set before any web is
    ''' counted: from CountSiteWebs for scope 1, from the site collection's AllWebs count for other
    ''' scopes, or to 0 for scope 3.
    ''' </summary>
    Private EntryCount As Integer
    ''' <summary>
    ''' Last percentage computed from _processedCount and EntryCount, passed to LogInformation as
    ''' its second argument.
    ''' </summary>
    Private intProgress As Integer
    ''' <summary>
    ''' Read only in CollectSiteSecurity: when it holds any text, each processed web calls
    ''' MarqueeRunner.OnTaskRunnerMarquee(False) before logging.
    ''' </summary>
    Private _marqueeText As String
#End Region

#Region "Methods"

#Region "Website Size"

    ''' <summary>
    ''' This Function retrieves the site size based on the database size
    ''' </summary>
    ''' <param name="WebSite">this parameter is used to get the size for particular site</param>
    ''' <param name="booIncludeSubSites">this parameter used to determine the subsites size also included or not</param>
    ''' <returns>SiteSize</returns>
    ''' <remarks></remarks>
    Private Function CalculateWebSize(ByVal WebSite As SPWeb, Optional ByVal booIncludeSubSites As Boolean = False) As Decimal
        ' Holds one database's document total. It is reset after each database, so a database
        ' whose SUM returns NULL adds 0 instead of repeating the previous database's figure.
        Dim decSize As Decimal
        ' The function name doubles as the running total, so the result is the sum of the document
        ' and version megabytes from every queried database.
        CalculateWebSize = 0
        Dim strSiteSizeQuery As String = ""
        Dim strsiteguids As String = ""
        Dim strProviderName As String = ""
        Dim strVersionTableSizeQuery As String = ""
        Dim cmdExectue As SqlCommand = Nothing
        Dim apdList As SqlDataAdapter = Nothing
        Dim cnConnection As SqlConnection = Nothing
        Dim objCurrentWebApp As SPWebApplication = Nothing
        Dim DtbListSize As New DataTable
        ' Any runtime error is logged by ErrHandler and execution resumes at the statement after
        ' the failing one, so a database that fails is skipped and the total from the others is
        ' still returned.
        On Error GoTo ErrHandler
        '****Get the site size from current script content databse
        objCurrentWebApp = WebSite.Site.WebApplication

        ' The filter is an OR chain of WebID comparisons, e.g. "WebID='a' OR WebID='b' " for a web
        ' with one subsite when subsites are included.
        strsiteguids = GetSiteGuidList(WebSite, booIncludeSubSites)
        ' Dividing by 1048576.0 converts bytes to megabytes as a decimal, so a 5242880-byte
        ' document contributes 5.0. SUM skips NULL sizes and returns NULL when no row matches.
        strSiteSizeQuery = "Select sum(Size/1048576.0) from AllDocs where (" & strsiteguids & ") and Size is not null and DeleteTransactionId=0x "
        'to calculate the version table size
        strVersionTableSizeQuery = "SELECT sum(Size/1048576.0) FROM AllDocVersions WHERE DeleteTransactionId =0x and id IN (SELECT id FROM AllDocs WHERE (" & strsiteguids & ") and DeleteTransactionId =0x and Size is not null)"

        ' Every content database of the web application is queried with the same filter, because
        ' the code does not look up which database holds the web. Databases without matching rows
        ' return NULL and add nothing. The version query counts only versions of documents that
        ' pass the same WebID filter.
        If objCurrentWebApp.ContentDatabases.Count > 0 Then
            For Each objContentDB As SPContentDatabase In objCurrentWebApp.ContentDatabases
                strProviderName = objContentDB.DatabaseConnectionString
                ' A new connection is opened for each database from that database's own connection
                ' string, and it is closed before the loop moves on.
                cnConnection = New SqlConnection(strProviderName)
                cnConnection.Open()
                '**** Checks the connection state
                If Not cnConnection Is Nothing And cnConnection.State = ConnectionState.Open Then
                    ' An empty filter would produce "where ()", so the queries run only when at
                    ' least one WebID was collected.
                    If Not String.IsNullOrEmpty(strsiteguids) Then
                        cmdExectue = New SqlCommand(strSiteSizeQuery, cnConnection)
                        ' DBNull here means this database has no matching documents with a size;
                        ' the conversion below reads the scalar again.
                        If Not IsDBNull(cmdExectue.ExecuteScalar()) Then
                            decSize = CDec(cmdExectue.ExecuteScalar())
                        End If
                        CalculateWebSize = CalculateWebSize + decSize
                        cmdExectue = Nothing
                        '** Calculate the version size history
                        CalculateWebSize = CalculateWebSize + GetVersionsSize(cnConnection, strVersionTableSizeQuery)
                        decSize = Nothing
                    End If
                    ' *****Dispose the connection
                    cnConnection.Close()
                    cnConnection = Nothing
                End If
                strProviderName = ""
            Next
        End If
        strSiteSizeQuery = ""
        strsiteguids = ""
        Exit Function
ErrHandler:
        ' The log entry carries the web URL, so a failure can be traced to the web being sized.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSizeFromContentDatabase()", Err.Number & vbTab & Err.Description, WebSite.Url)
        Resume Next
    End Function

    ''' <summary>
    ''' Runs the prepared version-history query on an already open connection and returns its
    ''' megabyte total. It returns 0 when the SUM is NULL or the query throws. The exception is
    ''' logged rather than rethrown, so CalculateWebSize keeps adding the other totals.
    ''' </summary>
    Private Function GetVersionsSize(ByRef sqlConnectionObj As SqlConnection, ByVal strVersionTableSizeQuery As String) As Decimal
        Dim sqlcmdHistoryVersionSizeQry As SqlClient.SqlCommand = Nothing
        Dim decHistoryVersionSize As Decimal = 0
        Try

            'to get the version table query size
            sqlcmdHistoryVersionSizeQry = New SqlCommand(strVersionTableSizeQuery, sqlConnectionObj)
            If Not IsDBNull(sqlcmdHistoryVersionSizeQry.ExecuteScalar()) Then
                decHistoryVersionSize = CDec(sqlcmdHistoryVersionSizeQry.ExecuteScalar())
            End If
            strVersionTableSizeQuery = ""
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSizeForVersionsHistory()", ex.Message)
        Finally
            If Not sqlcmdHistoryVersionSizeQry Is Nothing Then
                sqlcmdHistoryVersionSizeQry = Nothing
            End If
        End Try
        Return decHistoryVersionSize
    End Function

    ''' <summary>
    ''' Gets the Site GUIDs
    ''' </summary>
    ''' <param name="SpWeb"></param>
    ''' <param name="boolincludesubsites"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSiteGuidList(ByVal SpWeb As SPWeb, Optional ByVal boolincludesubsites As Boolean = False) As String
        ' Starting from "" makes the first append produce " WebID='<id>' OR "; every clause ends
        ' in a dangling OR, and the last one is stripped below.
        GetSiteGuidList = ""
        On Error GoTo ErrHandler

        If Not SpWeb Is Nothing Then
            GetSiteGuidList = GetSiteGuidList & " WebID='" & SpWeb.ID.ToString() & "' OR "
            ' Subsite clauses are appended only on request. GetSubSitesGUID receives the text
            ' built so far and returns it extended.
            If boolincludesubsites Then
                If SpWeb.Webs.Count > 0 Then
                    GetSiteGuidList = GetSubSitesGUID(SpWeb, GetSiteGuidList)
                End If
            End If
            ' Trimming first makes "OR" the last two characters, so " WebID='a' OR " becomes
            ' "WebID='a' OR" and then "WebID='a' ", ready for CalculateWebSize to wrap in
            ' parentheses.
            GetSiteGuidList = Trim(GetSiteGuidList)
            If GetSiteGuidList.StartsWith(",") Then GetSiteGuidList.Remove(0, 1)
            If GetSiteGuidList.EndsWith("OR") Then GetSiteGuidList = GetSiteGuidList.Remove(GetSiteGuidList.Length - 2, 2)
            SpWeb = Nothing
        End If
        ' A Nothing web leaves the result empty, which CalculateWebSize treats as nothing to
        ' query.
        Exit Function
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteGUIDs()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Gets the SubSites GUIDs
    ''' </summary>
    ''' <param name="SpWeb"></param>
    ''' <param name="strguidtext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSubSitesGUID(ByVal SpWeb As SPWeb, ByVal strguidtext As String) As String
        Dim objSubSites As SPWebCollection = Nothing
        Dim objWebsite As SPWeb
        On Error GoTo ErrHandler

        ' Walks the subsite tree depth first: each child's clause is appended before its own
        ' children's, giving a pre-order listing of the whole subtree.
        objSubSites = SpWeb.Webs
        If Not objSubSites Is Nothing Then
            If objSubSites.Count > 0 Then
                For Each objWebsite In objSubSites
                    If Not objWebsite Is Nothing Then
                        strguidtext = strguidtext & " WebID='" & objWebsite.ID.ToString() & "' OR "
                        ' Trimming after each append drops the trailing space, and the next
                        ' clause's leading space keeps clauses apart, e.g. "WebID='a' OR WebID='b'
                        ' OR".
                        strguidtext = Trim(strguidtext)
                        If objWebsite.Webs.Count > 0 Then
                            strguidtext = GetSubSitesGUID(objWebsite, strguidtext)
                        End If
                        ' Each child web is disposed once its whole subtree has been appended.
                        objWebsite.Dispose()
                    End If
                Next
            End If
            objSubSites = Nothing
        End If
        strguidtext = Trim(strguidtext)
        ' The returned text still ends in "OR"; GetSiteGuidList removes it.
        Return strguidtext
' After a logged error, Resume Next continues with the statement after the failure, so the clauses
' gathered so far are kept.
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSubSitesGUID()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    Private Sub CollectSiteSettings()
        On Error GoTo ErrHandler
        LogInformation("Retrieving details for '" & _targetUrl & "'", 0)
        Dim spwWeb As SPWeb = Nothing
        Dim spsTargetSite As SPSite = Nothing
        ' Scope 1 treats _targetUrl as a web application address and visits every site collection
        ' in it. Any other scope opens the site at _targetUrl and reports its web.
        If _reportScope = 1 Then
            Dim spWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not spWebApp Is Nothing Then
                Dim collSites As SPSiteCollection = spWebApp.Sites
                For Each spsSite As SPSite In collSites
                    Dim collWebsite As SPWebCollection = spsSite.AllWebs
                    ' AllWebs yields every web in the site collection, subsites included; the
                    ' root web's row walks the subsites, so only the root web is written here.
                    For Each spwWeb In collWebsite
                        ' A cancel request returns at once from the whole collection pass.
                        If IsCancelRequestReceived() Then Exit Sub
                        CheckSitePermissions(spwWeb)
                        LogInformation("Retrieving " & _reportName & " information for '" & IIf(spwWeb.Title.ToString() <> "", spwWeb.Title, spwWeb.Url) & "'", 0)
                        If spwWeb.IsRootWeb Then WriteSiteSettingsRow(spwWeb)
                        spwWeb.Dispose()
                    Next
                    collWebsite = Nothing
                    spsSite.Dispose()
                Next
                collSites = Nothing
                spWebApp = Nothing
            End If
        Else
            ' OpenWeb with no arguments opens the web named by _targetUrl inside that site.
            ' WriteSiteSettingsRow then reaches its subwebs itself when the scope is 2.
            spsTargetSite = New SPSite(_targetUrl)
            spwWeb = spsTargetSite.OpenWeb()
            CheckSitePermissions(spwWeb)
            LogInformation("Retrieving " & _reportName & " information for '" & IIf(spwWeb.Title.ToString() <> "", spwWeb.Title, spwWeb.Url) & "'", 0)
            WriteSiteSettingsRow(spwWeb)
        End If
        ' Releases the web still referenced at the end and the site opened for a single target.
        If Not spwWeb Is Nothing Then
            spwWeb.Close()
            spwWeb.Dispose()
            spwWeb = Nothing
        End If
        If Not spsTargetSite Is Nothing Then spsTargetSite.Dispose()
        Exit Sub
ErrHandler:
        ' The log names the current web when one is open, otherwise the target URL.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteSettingsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(spwWeb Is Nothing, _targetUrl, spwWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Write the Size Information in Table
    ''' </summary>
    ''' <param name="spworkWeb"></param>
    ''' <remarks></remarks>
    Private Sub WriteSiteSettingsRow(ByVal spworkWeb As SPWeb)
        Dim spwWeb As SPWeb
        Dim spwSubWebs As SPWebCollection
        Dim blnInfoText As Boolean = False
        On Error GoTo ErrHandler
        If Not spworkWeb Is Nothing Then
            ' A web for which CommonFunctions2.IsValidUrl returns False, given _includeHidden,
            ' produces no row, and its subwebs are not visited.
            If CommonFunctions2.IsValidUrl(spworkWeb.Url, _includeHidden, False, Nothing) Then
                Dim drwResultRow As DataRow
                drwResultRow = Nothing
                drwResultRow = _reportTable.NewRow()
                drwResultRow("Web URL") = spworkWeb.Url
                drwResultRow("Web Title") = spworkWeb.Title

                If Not spworkWeb.Description Is Nothing Then
                    drwResultRow("Description") = spworkWeb.Description
                End If

                If Not spworkWeb.RegionalSettings.TimeZone.Description Is Nothing Then
                    drwResultRow("Time Zone") = spworkWeb.RegionalSettings.TimeZone.Description
                End If

                If Not spworkWeb.Theme Is Nothing Then
                    drwResultRow("Theme") = spworkWeb.Theme.ToString()
                End If

                If Not spworkWeb.WebTemplate Is Nothing Then
                    drwResultRow("Template") = spworkWeb.WebTemplate
                End If

                ' Boolean settings are written only when True, so a disabled feature leaves its
                ' column unset in the row rather than storing False.
                If spworkWeb.QuickLaunchEnabled Then
                    drwResultRow("Quick Launch Enabled") = spworkWeb.QuickLaunchEnabled
                End If

                If spworkWeb.TreeViewEnabled Then
                    drwResultRow("Tree View Enabled") = spworkWeb.TreeViewEnabled
                End If

                If spworkWeb.SyndicationEnabled Then
                    drwResultRow("RSS Enabled") = spworkWeb.SyndicationEnabled
                End If

                If spworkWeb.MasterPageReferenceEnabled Then
                    drwResultRow("Master Page Reference Enabled") = spworkWeb.MasterPageReferenceEnabled.ToString()
                End If

                If Not spworkWeb.MasterUrl Is Nothing Then
                    drwResultRow("Master Page URL") = spworkWeb.MasterUrl
                End If

                ' Each row is saved at once: it is added, sent through _reportAdapter, and the
                ' table is cleared, so the next Update sends only the new row.
                _reportTable.Rows.Add(drwResultRow)
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If Not drwResultRow Is Nothing Then
                    drwResultRow = Nothing
                End If

                ' blnInfoText is local and starts False, so this message is logged once for each
                ' web that is written.
                If Not blnInfoText Then
                    LogInformation("Retrieving " & _reportName & " information for '" & IIf(spworkWeb.Title.ToString() <> "", spworkWeb.Title, spworkWeb.Url) & "'", 0)
                    blnInfoText = True
                End If

                ' For scopes 1 and 2 the method calls itself for each subweb the current user can
                ' see, and disposes each subweb after its subtree is written. In scope 1 this is
                ' how non-root webs get reported.
                If _reportScope = 2 Or _reportScope = 1 Then
                    spwSubWebs = spworkWeb.GetSubwebsForCurrentUser()
                    For Each spwWeb In spwSubWebs
                        If IsCancelRequestReceived() Then Exit Sub
                        CheckSitePermissions(spwWeb)
                        WriteSiteSettingsRow(spwWeb)
                        spwWeb.Dispose()
                    Next
                    spwSubWebs = Nothing
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spworkWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' This function gets web summary information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CollectSiteSecurity()
        On Error GoTo ErrHandler

        LogInformation("Retrieving details for '" & _targetUrl & "'", 0)
        Dim spwWeb As SPWeb = Nothing
        Dim spsTargetSite As SPSite = Nothing
        If _reportScope = 1 Then
            Dim spWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not spWebApp Is Nothing Then
                ' EntryCount is fixed before the loop, and every visited web, root or not, adds
                ' one to _processedCount. For example, the 6th of 24 webs gives CInt(25.0) = 25.
                EntryCount = CInt(CountSiteWebs(spWebApp))
                Dim collSites As SPSiteCollection = spWebApp.Sites
                For Each spsSite As SPSite In collSites
                    Dim collWebsite As SPWebCollection = spsSite.AllWebs
                    For Each spwWeb In collWebsite
                        If IsCancelRequestReceived() Then Exit Sub
                        CheckSitePermissions(spwWeb)
                        ' Guarding on EntryCount avoids a division by zero; with no count,
                        ' progress stays 0 and _processedCount is unchanged.
                        If EntryCount > 0 Then
                            _processedCount = _processedCount + 1
                            intProgress = CInt((_processedCount / EntryCount) * 100)
                        Else
                            _processedCount = _processedCount + 0
                            intProgress = 0
                        End If
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            MarqueeRunner.OnTaskRunnerMarquee(False)
                        End If
                        LogInformation("Retrieving " & _reportName & " information for '" & IIf(spwWeb.Title.ToString() <> "", spwWeb.Title, spwWeb.Url) & "'", intProgress)
                        ' Only root webs are written here; WriteSiteSecurityRow reaches their
                        ' subwebs through its own recursion.
                        If spwWeb.IsRootWeb Then WriteSiteSecurityRow(spwWeb)
                        spwWeb.Dispose()
                    Next
                    spsSite.Dispose()
                Next
                spWebApp = Nothing
            End If
        Else
            spsTargetSite = New SPSite(_targetUrl)
            spwWeb = spsTargetSite.OpenWeb()
            CheckSitePermissions(spwWeb)
            ' Scope 3 reports no progress percentage. Other single-target scopes count all webs of
            ' the site collection, so this one web yields a small share: 1 of 8 gives 12.5, which
            ' CInt rounds to even, giving 12.
            If _reportScope = 3 Then
                EntryCount = 0
            Else
                EntryCount = spwWeb.Site.AllWebs.Count
            End If
            If EntryCount > 0 Then
                _processedCount = _processedCount + 1
                intProgress = CInt((_processedCount / EntryCount) * 100)
            Else
                _processedCount = _processedCount + 0
                intProgress = 0
            End If
            If Not String.IsNullOrEmpty(_marqueeText) Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If
            LogInformation("Retrieving " & _reportName & " information for '" & IIf(spwWeb.Title.ToString() <> "", spwWeb.Title, spwWeb.Url) & "'", intProgress)
            ' In scope 2 the recursion in WriteSiteSecurityRow covers the subwebs, while progress
            ' is computed only once here.
            WriteSiteSecurityRow(spwWeb)
        End If
        If Not spwWeb Is Nothing Then
            spwWeb.Close()
            spwWeb.Dispose()
            spwWeb = Nothing
        End If
        If Not spsTargetSite Is Nothing Then spsTargetSite.Dispose()
        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteSecurityInformation()", Err.Number & vbTab & Err.Description & vbTab & If(spwWeb Is Nothing, _targetUrl, spwWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Write the Group Information in Table
    ''' </summary>
    ''' <param name="spworkWeb"></param>
    ''' <remarks></remarks>
    Private Sub WriteSiteSecurityRow(ByVal spworkWeb As SPWeb)
        Dim spwWeb As SPWeb
        Dim spwSubWebs As SPWebCollection
        Dim drwResultRow As DataRow
        Dim blnInfoText As Boolean
        On Error GoTo ErrHandler
        If Not spworkWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(spworkWeb.Url, _includeHidden, False, Nothing) Then
                _reportTable.NewRow()
                blnInfoText = False
                drwResultRow = _reportTable.NewRow
                drwResultRow("Web URL") = spworkWeb.Url
                drwResultRow("Web Title") = spworkWeb.Title
                ' Values are copied straight from the web. The two Inherits columns store the
                ' negation of HasUniqueRoleAssignments and HasUniqueRoleDefinitions, so True means
                ' the web has no role assignments or definitions of its own.
                drwResultRow("Allow Anonymous Access") = spworkWeb.AllowAnonymousAccess
                drwResultRow("Anonymous State") = spworkWeb.AnonymousState.ToString()
                drwResultRow("Allow Unsafe Updates") = spworkWeb.AllowUnsafeUpdates
                drwResultRow("Authentication Mode") = spworkWeb.AuthenticationMode.ToString()
                drwResultRow("Has External Security Provider") = spworkWeb.HasExternalSecurityProvider
                drwResultRow("Inherits Role Assignments") = Not spworkWeb.HasUniqueRoleAssignments
                drwResultRow("Inherits Role Definitions") = Not spworkWeb.HasUniqueRoleDefinitions
                drwResultRow("Request Access Enabled") = spworkWeb.RequestAccessEnabled
                drwResultRow("Request Access E-Mail") = spworkWeb.RequestAccessEmail
                ' The row is saved immediately through _reportAdapter, before any subweb is
                ' visited.
                _reportTable.Rows.Add(drwResultRow)
                _reportAdapter.Update(_reportTable)

                If Not blnInfoText Then
                    LogInformation("Retrieving " & _reportName & " information for '" & IIf(spworkWeb.Title.ToString() <> "", spworkWeb.Title, spworkWeb.Url) & "'", 0)
                    blnInfoText = True
                End If
                If Not drwResultRow Is Nothing Then
                    drwResultRow = Nothing
                End If

                ' Same recursion as WriteSiteSettingsRow: subwebs visible to the current user,
                ' each disposed after its subtree is written.
                If _reportScope = 2 Or _reportScope = 1 Then
                    spwSubWebs = spworkWeb.GetSubwebsForCurrentUser()
                    For Each spwWeb In spwSubWebs
                        If IsCancelRequestReceived() Then Exit Sub
                        CheckSitePermissions(spwWeb)
                        WriteSiteSecurityRow(spwWeb)
                        spwWeb.Dispose()
                    Next
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        ' After logging, execution resumes at the next statement, so the remaining columns and
        ' subwebs are still attempted.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSecurityInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spworkWeb.Url)
        Resume Next
    End Sub

    '***Content Types
    ''' <summary>
    ''' This function gets website's Content Type information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CollectContentTypes()
        On Error GoTo ErrHandler
        LogInformation("Retrieving details for '" & _targetUrl & "'", 0)
        Dim spwWeb As SPWeb = Nothing
        Dim spsTargetSite As SPSite = Nothing
        ' Scope handling matches CollectSiteSettings: in scope 1 only root webs are handed to
        ' WriteContentTypeRows, which recurses into their subwebs.
        If _reportScope = 1 Then
            Dim spWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not spWebApp Is Nothing Then
                Dim collSites As SPSiteCollection = spWebApp.Sites
                For Each spsSite As SPSite In collSites
                    Dim collWebsite As SPWebCollection = spsSite.AllWebs
                    For Each spwWeb In collWebsite
                        If IsCancelRequestReceived() Then Exit Sub
                        CheckSitePermissions(spwWeb)
                        LogInformation("Retrieving " & _reportName & " information for '" & IIf(spwWeb.Title.ToString() <> "", spwWeb.Title, spwWeb.Url) & "'", 0)
                        If spwWeb.IsRootWeb Then WriteContentTypeRows(spwWeb)
                        spwWeb.Dispose()
                    Next
                    collWebsite = Nothing
                    spsSite.Dispose()
                Next
                collSites = Nothing
                spWebApp = Nothing
            End If
        Else
            spsTargetSite = New SPSite(_targetUrl)
            spwWeb = spsTargetSite.OpenWeb()
            CheckSitePermissions(spwWeb)
            LogInformation("Retrieving " & _reportName & " information for '" & IIf(spwWeb.Title.ToString() <> "", spwWeb.Title, spwWeb.Url) & "'", 0)
            WriteContentTypeRows(spwWeb)
        End If
        If Not spwWeb Is Nothing Then
            spwWeb.Close()
            spwWeb.Dispose()
            spwWeb = Nothing
        End If
        If Not spsTargetSite Is Nothing Then spsTargetSite.Dispose()
        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteContentTypesInformation()", Err.Number & vbTab & Err.Description & vbTab & If(spwWeb Is Nothing, _targetUrl, spwWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one report row for each field of every content type on the web whose group is not
    ''' "_hidden", then recurses into visible subwebs for scopes 1 and 2. A content type with 3
    ''' fields yields 3 rows that repeat its name, description, group, templates, read-only flag and
    ''' version and differ only in Column References; a content type with no fields yields no row.
    ''' </summary>
    Private Sub WriteContentTypeRows(ByVal spworkWeb As SPWeb)
        Dim spwWeb As SPWeb
        Dim spwSubWebs As SPWebCollection
        Dim conttypeCol As SPContentTypeCollection
        Dim isInfoTextWritten As Boolean
        Dim webUrl, webTitle, colName As String
        Dim column As SPField
        On Error GoTo ErrHandler
        If Not spworkWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(spworkWeb.Url, _includeHidden, False, Nothing) Then
                conttypeCol = spworkWeb.ContentTypes
                webUrl = ""
                webTitle = ""
                ' URL and title are read once per web and reused for every row.
                webUrl = spworkWeb.Url
                webTitle = spworkWeb.Title
                isInfoTextWritten = False

                For Each [ctype] As SPContentType In conttypeCol
                    ' Cancellation is checked once per content type; a cancel stops before the
                    ' next type and skips the subwebs.
                    If IsCancelRequestReceived() Then Exit Sub
                    ' Comparing in lower case also excludes a group spelled "_Hidden".
                    If [ctype].Group.ToLower() <> "_hidden" Then
                        colName = ""

                        For Each column In [ctype].Fields

                            Dim row As DataRow = _reportTable.NewRow()

                            row("Web URL") = webUrl
                            row("Web Title") = webTitle
                            row("Content Type") = [ctype].Name
                            row("Description") = [ctype].Description
                            row("Group") = [ctype].Group.ToString()
                            row("Document Template") = [ctype].DocumentTemplate
                            row("Document Template URL") = [ctype].DocumentTemplateUrl
                            row("Read Only") = [ctype].[ReadOnly]
                            row("Column References") = column.Title
                            row("Version") = [ctype].Version

                            ' As in WriteSiteSettingsRow, each row is saved and the table is
                            ' cleared before the next field is processed.
                            _reportTable.Rows.Add(row)
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()

                            If Not row Is Nothing Then
                                row = Nothing
                            End If

                            ' Logged once per web, naming the first content type that produced a
                            ' row.
                            If Not isInfoTextWritten Then
                                LogInformation("Retrieving " & _reportName & " information for '" & IIf(spworkWeb.Title.ToString() <> "", spworkWeb.Title, spworkWeb.Url) & "'" & vbCrLf & "Content Type: " & [ctype].Name, 0)
                                isInfoTextWritten = True
                            End If

                        Next
                    End If
                Next

                If _reportScope = 2 Or _reportScope = 1 Then
                    spwSubWebs = spworkWeb.GetSubwebsForCurrentUser()
                    For Each spwWeb In spwSubWebs
                        If IsCancelRequestReceived() Then Exit Sub
                        CheckSitePermissions(spwWeb)
                        WriteContentTypeRows(spwWeb)
                        spwWeb.Dispose()
                    Next
                    spwSubWebs = Nothing
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        ' The log names the web whose content types failed; Resume Next then continues with the
        ' following statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteContentTypesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spworkWeb.Url)
        Resume Next
    End Sub
#End Region
#End Region

End Class
