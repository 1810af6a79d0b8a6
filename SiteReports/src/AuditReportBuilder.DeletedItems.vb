' Builds SharePoint change-log reports of two kinds: deleted items in a web, and the first and
' last activity of each list. WriteDeletedItems pages through item changes of a web or of `_list`.
' It looks each change up in recycle-bin rows that GetDeletedItemsTable reads from the content
' databases of the web application, turns user IDs and names into login names, and writes one row
' per change. WriteListActivity walks the lists, and WriteFirstAndLastActivity writes one row per
' list from that list's change log. Both report paths widen the shared
' `Common.ChangeLogReportsDataAvailableSinceDate` to the earliest change seen, and they clear
' `_reportTable` after each adapter update. BuildChangeQuery turns report options and the
' change-log job's last run into start and end change tokens and an SPChangeQuery.
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application
Imports System.IO
Imports Microsoft.SharePoint.Administration
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.ComponentModel
Imports Microsoft.SharePoint.Taxonomy
Imports System.Data.SqlClient
Imports System.Xml.XPath

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter
    ''' <summary>
    ''' Set by BuildChangeQuery to one day after the change-log job time it reads back, so a job
    ''' time of 08:00 on day D gives 08:00 on day D+1.
    ''' </summary>
    Public ComputedStartDate As Date

    ''' <summary>
    ''' Writes one report row per change that the change query returns. Item details come from the
    ''' recycle-bin table when a row with the change's UniqueId exists; otherwise only the web URL,
    ''' web title and deleted date are filled. Any exception outside the per-list lookup is logged
    ''' with the web URL and ends the method.
    ''' </summary>
    Private Sub WriteDeletedItems(ByVal wObjSPWeb As SPWeb, ByVal scopeType As ChangeKind)
        Try

            Dim objHashTableUsers As New Hashtable
            Dim objHashTableUsersSituser As New Hashtable
            Dim dtDeletedItems As New DataTable
            Dim webAllLists As SPListCollection = wObjSPWeb.Lists
            Dim deletedUser As String = ""
            Dim objSPRegion As SPRegionalSettings
            Dim objTimeZone As SPTimeZone
            objSPRegion = wObjSPWeb.RegionalSettings
            objTimeZone = objSPRegion.TimeZone

            Dim webURL As String = ""
            Dim webTitle As String = ""
            Dim deletedUserName As String = ""
            Dim webChangeToken As SPChangeToken = Nothing
            Dim listChangeToken As SPChangeToken = Nothing
            Dim webChangeQuery As SPChangeQuery = Nothing
            ' A False result from BuildChangeQuery2 ends the method before any change is read;
            ' otherwise webChangeQuery holds the range and the change types to fetch.
            Dim continueProcessing As Boolean = BuildChangeQuery2(wObjSPWeb, scopeType, webChangeToken, listChangeToken, webChangeQuery, Nothing)
            If (Not continueProcessing) Then
                Exit Sub
            End If
            Dim objSPChangeCollection As SPChangeCollection
            ' When `_scopeMode` is 3 the changes come from `_list` alone, otherwise from the whole
            ' web; the paging step at the end of the loop makes the same choice.
            If (Me._scopeMode = 3) Then
                objSPChangeCollection = Me._list.GetChanges(webChangeQuery)
            Else
                objSPChangeCollection = wObjSPWeb.GetChanges(webChangeQuery)
            End If
            If (objSPChangeCollection Is Nothing) Then
                Exit Sub
            End If

            Dim wDelObjTimeStamp As DateTime = CommonFunctions.GetFirstChangeTime(objSPChangeCollection)

            ' Keeps the shared date at the earliest first-change time seen across calls, with
            ' DateTime.MinValue meaning unset on either side. For example, a shared value of day 5
            ' and a first change on day 2 moves it to day 2, while a first change on day 8 leaves
            ' it unchanged.
            If (Common.ChangeLogReportsDataAvailableSinceDate = DateTime.MinValue) And (wDelObjTimeStamp <> DateTime.MinValue) Then
                Common.ChangeLogReportsDataAvailableSinceDate = wDelObjTimeStamp
            ElseIf (Common.ChangeLogReportsDataAvailableSinceDate <> DateTime.MinValue) And (wDelObjTimeStamp <> DateTime.MinValue) Then
                If (wDelObjTimeStamp < Common.ChangeLogReportsDataAvailableSinceDate) Then
                    Common.ChangeLogReportsDataAvailableSinceDate = wDelObjTimeStamp
                End If
            End If

            ' Fetched once per web, before paging starts, and searched by Id for each change
            ' below.
            dtDeletedItems = GetDeletedItemsTable(wObjSPWeb) 'to hold deleted items url
            ' Only the first batch's count is added here; batches fetched later in the loop do not
            ' add to `_changeCount`.
            Me._changeCount = Me._changeCount + (objSPChangeCollection.Count)
            Dim objSPsiteUserColl As SPUserCollection = wObjSPWeb.SiteUsers  'to hold the users in the container 
            Dim objSPUser As SPUser
            ' Builds two lookups into login names: by user ID for the deleter and author columns,
            ' and by display name for the last-modified user taken from the event cache. When two
            ' users share a key, the first one enumerated is kept.
            For Each objSPUser In wObjSPWeb.SiteUsers '  to get the login name from user id and user name.
                If (Not objHashTableUsers.Contains(objSPUser.ID)) Then
                    objHashTableUsers.Add(objSPUser.ID, objSPUser.LoginName) 'to add id  and login name 
                End If
                If (Not objHashTableUsersSituser.Contains(objSPUser.Name)) Then
                    objHashTableUsersSituser.Add(objSPUser.Name, objSPUser.LoginName)
                End If
            Next
            webURL = wObjSPWeb.Url
            webTitle = wObjSPWeb.Title
            Dim objSPList As SPList
            Dim deletedSiteUrl As String
            If Not String.IsNullOrEmpty(Me._marqueeText) Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If
            Dim retrieveTitleContine As Boolean = False
            ' Each pass handles one batch; the end of the pass either stops on a short batch or
            ' fetches the next batch from that batch's LastChangeToken.
            While True
                If Me.CheckThreadAbortion Then
                    Exit Sub
                End If
                For Each item As SPChange In objSPChangeCollection
                    ' The check at the top of a change leaves the method at once and skips the
                    ' cleanup after the loop, while the check after counting leaves only the loop,
                    ' so that cleanup still runs.
                    If Me.CheckThreadAbortion Then
                        Exit Sub
                    End If
                    Me._processedChanges = Me._processedChanges + 1
                    If Me.CheckThreadAbortion Then
                        Exit While
                    End If
                    ' The change is read as an item change so that its ListId and UniqueId can be
                    ' used.
                    Dim objDeletedItems As SPChangeItem = item
                    objSPList = Nothing

                    ' A failed list lookup is logged and leaves objSPList as Nothing, which skips
                    ' this one change instead of ending the run.
                    Try
                        If (Me._scopeMode = 3) Then
                            objSPList = Me._list
                        Else
                            objSPList = webAllLists(objDeletedItems.ListId)
                        End If
                    Catch ex As Exception
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPDeletedItems()", ex.Message)
                    End Try
                    If (objSPList IsNot Nothing) Then
                        Dim rtnListVal As Boolean = True
                        If (Me._scopeMode <> 3) Then
                            ' When `_scopeMode` is 3 the single list is always reported; in other
                            ' modes any value other than All lets MatchesListTemplate drop the
                            ' list's changes.
                            If (Me._listTemplateNames <> "All") Then 'Blocking list filtered by template type based on the Report options
                                rtnListVal = MatchesListTemplate(wObjSPWeb, objSPList)
                            End If
                        End If
                        If (rtnListVal) Then
                            Dim spSingleDataRow As DataRow = Nothing
                            spSingleDataRow = Me._reportTable.NewRow()
                            spSingleDataRow.Item("Web URL") = webURL
                            spSingleDataRow.Item("Web Title") = webTitle
                            deletedSiteUrl = "" 'to clear the variables and values
                            If Not dtDeletedItems Is Nothing Then
                                ' Matches the change's UniqueId against the document id column of
                                ' the recycle-bin rows. Only the first match is used; with no
                                ' match the row keeps just the web fields and the deleted date.
                                Dim arrfullReportDtDeletedItems As DataRow() = dtDeletedItems.Select("Id='" + objDeletedItems.UniqueId.ToString + "'")
                                If Not arrfullReportDtDeletedItems Is Nothing And arrfullReportDtDeletedItems.Length > 0 Then
                                    Dim full_ReportDtdeletedItems As DataRow = arrfullReportDtDeletedItems(0)
                                    If Not full_ReportDtdeletedItems Is Nothing Then
                                        If Not IsDBNull(full_ReportDtdeletedItems("DirName")) Then
                                            ' Item URL joins DirName and title with a slash, so
                                            ' DirName Shared Documents and title a.docx give
                                            ' Shared Documents/a.docx.
                                            spSingleDataRow.Item("Item URL") = full_ReportDtdeletedItems("DirName") & "/" & full_ReportDtdeletedItems("title")
                                        End If
                                        If Not IsDBNull(full_ReportDtdeletedItems("title")) Then
                                            spSingleDataRow.Item("Item Name") = full_ReportDtdeletedItems("title")
                                        End If
                                        'to get the deleted items size from the original datatable
                                        If objSPList.BaseTemplate = SPListTemplateType.DocumentLibrary Or objSPList.BaseTemplate = SPListTemplateType.PictureLibrary Or objSPList.BaseTemplate = SPListTemplateType.XMLForm Or objSPList.BaseTemplate = 130 Or objSPList.BaseTemplate = 212 Or objSPList.BaseTemplate = SPListTemplateType.WebPageLibrary Then
                                            ' Size is reported only for the library templates
                                            ' tested above. Bytes are divided by 1,048,576, so
                                            ' 1,572,864 bytes give 1.5 MB. The positive check runs
                                            ' before rounding, so 512 bytes (0.000488 MB) is
                                            ' stored as 0.000, while a size of zero leaves the
                                            ' column empty.
                                            If (Not IsDBNull(full_ReportDtdeletedItems("size"))) Then
                                                Dim documentSize As Decimal = full_ReportDtdeletedItems("size") / (1024 * 1024)
                                                If (documentSize > 0) Then
                                                    documentSize = Decimal.Round(documentSize, 3)
                                                    spSingleDataRow.Item("Size (in MB)") = documentSize
                                                End If
                                            End If
                                        End If
                                        Dim delUserID As Integer = 0
                                        Dim delUserDisplayName As String = ""
                                        ' The deleter's ID is looked up in the ID table; an ID
                                        ' that is not among the site users leaves both Deleted By
                                        ' columns empty.
                                        delUserID = full_ReportDtdeletedItems("deleteuserid")
                                        If objHashTableUsers.Contains(delUserID) Then 'To check whether the Siteuser contains the deleted user ID
                                            deletedUserName = objHashTableUsers.Item(delUserID)
                                            If (Not IsDBNull(deletedUserName)) Then
                                                spSingleDataRow.Item("Deleted By - User Name") = deletedUserName
                                                delUserDisplayName = deletedUserName.Substring(deletedUserName.IndexOf("\") + 1)
                                                spSingleDataRow.Item("Deleted By - Display Name") = delUserDisplayName
                                            End If
                                        End If
                                        'to get the created user name from user id
                                        Dim objItemAddedAuthID As Integer = 0
                                        objItemAddedAuthID = full_ReportDtdeletedItems("AuthorId")
                                        If objHashTableUsers.Contains(objItemAddedAuthID) Then 'To check whether the Siteuser contains the author user ID
                                            spSingleDataRow.Item("Created By - User Name") = objHashTableUsers.Item(objItemAddedAuthID)
                                        End If

                                        spSingleDataRow("Created Date") = Common.FormatDateTime(full_ReportDtdeletedItems("TimeCreated")).ToLocalTime
                                        ' Ordinal 7 is the unnamed subquery column from
                                        ' GetDeletedItemsTable holding the latest event-cache time
                                        ' for event type 8194 on this document. Ordinal 8 below is
                                        ' that event's ModifiedBy, which is matched against the
                                        ' display-name table.
                                        If Not IsDBNull(full_ReportDtdeletedItems(7)) Then
                                            spSingleDataRow("Last Modified Date") = Common.FormatDateTime(full_ReportDtdeletedItems(7)).ToLocalTime
                                        Else
                                            spSingleDataRow("Last Modified Date") = DBNull.Value
                                        End If

                                        If (Not IsDBNull(full_ReportDtdeletedItems(8))) Then 'modified by user name
                                            If (objHashTableUsersSituser.Contains(full_ReportDtdeletedItems(8))) Then
                                                spSingleDataRow("Last Modified By - User Name") = objHashTableUsersSituser.Item(full_ReportDtdeletedItems(8))
                                            End If
                                        End If
                                        delUserID = 0
                                        deletedUserName = ""
                                        full_ReportDtdeletedItems = Nothing
                                    End If
                                    arrfullReportDtDeletedItems = Nothing
                                End If
                            End If
                            ' Deleted Date comes from the change itself, so it is filled even when
                            ' no recycle-bin row matched.
                            spSingleDataRow.Item("Deleted Date") = objDeletedItems.Time.ToLocalTime
                            ' Each row is written through the adapter and cleared straight away,
                            ' so `_reportTable` holds at most one row at a time.
                            Me._reportTable.Rows.Add(spSingleDataRow)
                            Me._reportAdapter.Update(Me._reportTable)
                            Me._reportTable.Rows.Clear()
                            ' The progress message is posted once per call, after the first row
                            ' has been written.
                            If retrieveTitleContine = False Then
                                If (Me._scopeMode = 3) Then
                                    Me.PerformAsyncOpStarted("Retrieving " + Me._reportLabel + " information for '" + Me._list.Title + "'", 0)
                                Else
                                    Me.PerformAsyncOpStarted("Retrieving " + Me._reportLabel + " information for '" + wObjSPWeb.Title + "'", 0)
                                End If
                                retrieveTitleContine = True
                            End If
                            If spSingleDataRow IsNot Nothing Then
                                spSingleDataRow = Nothing
                            End If
                        End If
                    End If
                Next
                ' A batch smaller than FetchLimit is taken as the last one, and a full batch
                ' restarts the query at its LastChangeToken. If the last full batch is followed by
                ' an empty one, that empty batch passes through the loop once and then ends it.
                If objSPChangeCollection.Count < webChangeQuery.FetchLimit Then
                    Exit While
                Else
                    webChangeToken = objSPChangeCollection.LastChangeToken
                    webChangeQuery.ChangeTokenStart = webChangeToken
                    If (Me._scopeMode = 3) Then
                        objSPChangeCollection = Me._list.GetChanges(webChangeQuery)
                    Else
                        objSPChangeCollection = wObjSPWeb.GetChanges(webChangeQuery)
                    End If
                End If
            End While
            objHashTableUsers.Clear()
            objHashTableUsers = Nothing
            objHashTableUsersSituser.Clear()
            objHashTableUsersSituser = Nothing
            dtDeletedItems = Nothing
            webAllLists = Nothing
            wObjSPWeb = Nothing
        Catch ex As Exception
            ' Err.Number and Err.Description are filled by Visual Basic from the caught exception
            ' and are logged together with the web URL.
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPDeletedItems()", Err.Number.ToString() & vbTab & Err.Description & vbTab & wObjSPWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Queries every content database of the web's web application directly and merges the results
    ''' into one table, with one row per recycle-bin entry joined to its document in this web. Each
    ''' failing statement is logged, and Resume Next carries on with the next one, so a database
    ''' that cannot be opened adds no rows while the others still merge.
    ''' </summary>
    Private Function GetDeletedItemsTable(ByVal wObjSPWeb As SPWeb) As DataTable
        'Gets the deleted items from all the content databases
        On Error GoTo Err_Handler
        Dim strConnectionString As String = ""
        Dim strCommand As String = ""
        Dim objSqlDataAdapter As SqlDataAdapter = Nothing
        Dim objSqlConnection As SqlConnection = Nothing

        Dim objWebApp As SPWebApplication = Nothing
        Dim mergedTitleAndUrlOfDeletedItems As DataTable = New DataTable
        Dim dictionary As Hashtable = New Hashtable
        Dim strWsscontent As String = "wsscontent"
        objWebApp = wObjSPWeb.Site.WebApplication

        ' Column order matters, because WriteDeletedItems reads the two unnamed subquery columns
        ' by ordinal: 7 for the latest time of event type 8194 on the document and 8 for that
        ' event's ModifiedBy. The @WebId parameter limits the rows to this web.
        strCommand = "select d.id,rb.title,d.DirName,rb.deleteuserid,d.size,d.TimeCreated,rb.AuthorId,(select top 1 eventtime from eventcache where docid=d.id and eventtype=8194 and eventtime = (select max(eventtime) from eventcache where docid=d.id and eventtype=8194)),(select top 1 ModifiedBy from eventcache where docid=d.id and eventtype=8194 and eventtime = (select max(eventtime) from eventcache where docid=d.id and eventtype=8194)) from Recyclebin rb inner join alldocs d on rb.docid=d.id and d.webid=@WebId"

        ' With no content databases, the table comes back with no columns at all.
        If objWebApp.ContentDatabases.Count > 0 Then
            For Each contentDb As SPContentDatabase In objWebApp.ContentDatabases
                strConnectionString = contentDb.DatabaseConnectionString
                objSqlConnection = New SqlConnection(strConnectionString)
                ' This connection only decides whether the fill runs; the SqlDataAdapter builds
                ' its own connection from the same string and opens and closes it during Fill.
                objSqlConnection.Open()
                If (Not objSqlConnection Is Nothing And objSqlConnection.State = ConnectionState.Open) Then
                    Dim fetchedRecyclebinItemTitleAndUrl As DataTable = New DataTable
                    objSqlDataAdapter = New SqlDataAdapter(strCommand, strConnectionString)
                    objSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@WebId", wObjSPWeb.ID)
                    objSqlDataAdapter.Fill(fetchedRecyclebinItemTitleAndUrl)
                    ' Merge with preserveChanges set to True appends each database's rows, and the
                    ' schema comes from the first filled table.
                    mergedTitleAndUrlOfDeletedItems.Merge(fetchedRecyclebinItemTitleAndUrl, True)
                    fetchedRecyclebinItemTitleAndUrl = Nothing
                    objSqlConnection.Close()
                    objSqlConnection = Nothing
                End If
                strConnectionString = ""
            Next
        End If
        strCommand = ""
        objSqlDataAdapter = Nothing
        Return mergedTitleAndUrlOfDeletedItems
' Reached only on error, since Return leaves the function before this label; Resume Next then
' continues with the statement after the one that failed.
Err_Handler:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetTitleAndUrlOfDeletedItems()", Err.Number.ToString() & vbTab & Err.Description, wObjSPWeb.Url)
        Resume Next
    End Function

    ''' <summary>
    ''' Writes one activity row per list: only `_list` when `_scopeMode` is 3, otherwise each list
    ''' of the web, hidden ones included, that passes the template filter. The two user tables are
    ''' built once and shared by every list.
    ''' </summary>
    Private Sub WriteListActivity(ByVal objSPWeb As SPWeb, ByVal scopeType As ChangeKind)
        On Error GoTo Err_Handler
        Dim dictUsers As New Hashtable
        Dim dictUsersSituser As New Hashtable
        Dim objSPUser As SPUser
        ' dictUsers maps display name to login name and dictUsersSituser maps ID to login name; on
        ' a duplicate key the first user enumerated is kept.
        For Each objSPUser In objSPWeb.SiteUsers()
            If (Not dictUsers.Contains(objSPUser.Name)) Then
                dictUsers.Add(objSPUser.Name, objSPUser.LoginName)
            End If
            If (Not dictUsersSituser.Contains(objSPUser.ID)) Then
                dictUsersSituser.Add(objSPUser.ID, objSPUser.LoginName)
            End If
        Next
        'Start: To get the list activity information
        Dim varCounter As Integer = 0
        Dim plistCount As Integer = 0
        If (Me._scopeMode = 3) Then
            WriteFirstAndLastActivity(Me._list, dictUsers, dictUsersSituser)
        Else
            varCounter = 0
            plistCount = objSPWeb.Lists.Count
            For Each objSPlist As SPList In objSPWeb.Lists 'Including hidden lists

                Dim rtnListVal As Boolean = True
                ' Abortion is checked before each list, and leaving here skips clearing the user
                ' tables.
                If CheckThreadAbortion() Then
                    Exit Sub
                End If
                varCounter = varCounter + 1

                If (Me._listTemplateNames <> "All") Then 'Blocking is filtered by the report options
                    rtnListVal = MatchesListTemplate(objSPWeb, objSPlist)
                End If
                If rtnListVal Then
                    WriteFirstAndLastActivity(objSPlist, dictUsers, dictUsersSituser)
                End If
            Next
        End If

        dictUsers = Nothing
        dictUsersSituser = Nothing
        Exit Sub
' Any failing statement, including one inside the list loop, is logged with the web URL, and
' Resume Next continues with the statement after it.
Err_Handler:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListActivityInformation()", Err.Number.ToString() & vbTab & Err.Description & vbTab & objSPWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds one row holding the list's web and list identity, then fills the first- and
    ''' last-activity columns from the list's change log. The row is written even when the query is
    ''' skipped or returns no changes. Errors while reading change details are logged separately,
    ''' and the row is still written with whatever was filled.
    ''' </summary>
    Private Sub WriteFirstAndLastActivity(ByVal objSPList As SPList, ByVal dictUsersUsername As Hashtable, ByVal dictUsersUserId As Hashtable)
        Dim objChangeLogCollection As SPChangeCollection = Nothing
        Dim objFirstActivity As SPChange
        Dim objLastActivity As SPChange
        Dim webChangeQuery As SPChangeQuery = Nothing
        Dim row_Title As String = ""
        Dim itemUrl As String = ""
        Dim itemName As String = ""
        Dim userName As String = ""
        Dim changeType As String = ""

        Dim listChangesCount As Integer
        Dim dtListActivityInfo As New DataTable
        Dim regionLoacalChangeToken As SPChangeToken
        Dim userLocalChangeToken As SPChangeToken
        Dim userRowLocal As DataRow

        Try
            objFirstActivity = Nothing
            objLastActivity = Nothing
            listChangesCount = 0
            regionLoacalChangeToken = Nothing
            userLocalChangeToken = Nothing
            userRowLocal = Nothing
            listChangesCount = 0
            Dim retrieveTitleContine As Boolean
            ' The query is always built at list scope over this list, whatever scope the caller is
            ' reporting.
            Dim continueProcessing As Boolean = BuildChangeQuery2(objSPList.ParentWeb, ChangeKind.ListScope, regionLoacalChangeToken, userLocalChangeToken, webChangeQuery, objSPList)

            retrieveTitleContine = False
            userRowLocal = Me._reportTable.NewRow()
            userRowLocal("web URL") = objSPList.ParentWeb.Url
            userRowLocal("web Title") = objSPList.ParentWeb.Title
            userRowLocal("list URL") = objSPList.RootFolder.ServerRelativeUrl
            userRowLocal("list name") = objSPList.Title

            If continueProcessing Then
                objChangeLogCollection = objSPList.GetChanges(webChangeQuery)
                If Not objChangeLogCollection Is Nothing And objChangeLogCollection.Count > 0 Then
                    Dim firstChangeTime As DateTime = CommonFunctions.GetFirstChangeTime(objChangeLogCollection)
                    If (Common.ChangeLogReportsDataAvailableSinceDate = DateTime.MinValue) And (firstChangeTime <> DateTime.MinValue) Then
                        Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                    ElseIf (Common.ChangeLogReportsDataAvailableSinceDate <> DateTime.MinValue) And (firstChangeTime <> DateTime.MinValue) Then
                        If (firstChangeTime < Common.ChangeLogReportsDataAvailableSinceDate) Then
                            Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                        End If
                    End If

                    ' The first change of the first batch becomes the first activity.
                    ' listChangesCount starts as the first batch's size and later holds only the
                    ' size of the latest batch fetched, not a running total.
                    listChangesCount = listChangesCount + objChangeLogCollection.Count
                    objFirstActivity = objChangeLogCollection(0)
                    If objChangeLogCollection.Count = 1 Then
                        objLastActivity = objFirstActivity
                    Else
                        ' This query asks for all object and change types, so later batches can
                        ' hold changes the first query left out.
                        webChangeQuery = New SPChangeQuery(True, True)
                        webChangeQuery.ChangeTokenStart = objChangeLogCollection.LastChangeToken
                        ' The end token stays the one built for the list, so paging stops at the
                        ' same upper bound as the first query.
                        webChangeQuery.ChangeTokenEnd = userLocalChangeToken
                        ' Paging stops at the first empty batch, and the last activity is the
                        ' final change of the last non-empty batch. A batch of fewer than
                        ' FetchLimit changes is taken as complete.
                        Do
                            If objChangeLogCollection.Count < webChangeQuery.FetchLimit Then
                                ' On this path listChangesCount still equals the current batch's
                                ' size, so this index points at its last change.
                                objLastActivity = objChangeLogCollection(listChangesCount - 1)
                                Exit Do
                            End If
                            objLastActivity = objChangeLogCollection(objChangeLogCollection.Count - 1)
                            objChangeLogCollection = objSPList.GetChanges(webChangeQuery)
                            listChangesCount = objChangeLogCollection.Count
                            webChangeQuery.ChangeTokenStart = objChangeLogCollection.LastChangeToken
                            If listChangesCount > 0 Then
                                objLastActivity = objChangeLogCollection(listChangesCount - 1)
                            End If
                        Loop While listChangesCount > 0
                    End If
                    Try
                        If (objFirstActivity IsNot Nothing) Then
                            userRowLocal("First Activity Date") = objFirstActivity.Time.ToLocalTime
                            ' Item details for the first activity are read only when it is not a
                            ' delete; for a delete, only its date is filled.
                            If (objFirstActivity.ChangeType <> SPChangeType.Delete) Then 'if it is an item present
                                CommonFunctions2.GetSPChangeDetails(objSPList.ParentWeb, objFirstActivity, objSPList, itemName, itemUrl, userName, row_Title)
                                If Not String.IsNullOrEmpty(row_Title) Then
                                    userRowLocal("First Activity - Transaction") = row_Title
                                End If
                                If Not String.IsNullOrEmpty(itemName) Then
                                    userRowLocal("First Activity - Item Name") = itemName
                                End If
                                If Not String.IsNullOrEmpty(itemUrl) Then
                                    userRowLocal("First Activity - Item Url") = itemUrl
                                End If
                                If Not String.IsNullOrEmpty(userName) Then
                                    ' userName is replaced by a login name when it matches a known
                                    ' display name; otherwise the raw value is written.
                                    If (dictUsersUsername.ContainsKey(userName)) Then
                                        userName = dictUsersUsername(userName)
                                    End If
                                    userRowLocal("First Activity - User Name") = userName
                                End If
                            End If

                        End If
                        ' When listChangesCount is 1 the four strings are not reset, so the Last
                        ' Activity columns reuse the details read for the first activity. This
                        ' happens for a list with a single change and also when the final batch
                        ' holds exactly one change.
                        If (listChangesCount <> 1) Then
                            itemName = ""
                            itemUrl = ""
                            userName = ""
                            row_Title = ""
                            If (objLastActivity IsNot Nothing) Then
                                CommonFunctions2.GetSPChangeDetails(objSPList.ParentWeb, objLastActivity, objSPList, itemName, itemUrl, userName, row_Title)
                            End If
                        End If
                        ' For a list with one change, this date equals the First Activity Date.
                        userRowLocal("Last Activity Date") = objLastActivity.Time.ToLocalTime
                        If Not String.IsNullOrEmpty(row_Title) Then
                            userRowLocal("Last Activity - Transaction") = row_Title
                        End If
                        If Not String.IsNullOrEmpty(itemName) Then
                            userRowLocal("Last Activity - Item Name") = itemName
                        End If
                        If Not String.IsNullOrEmpty(itemUrl) Then
                            userRowLocal("Last Activity - Item Url") = itemUrl
                        End If
                        If Not String.IsNullOrEmpty(userName) Then
                            If (dictUsersUsername.ContainsKey(userName)) Then
                                userName = dictUsersUsername(userName)
                            End If
                            userRowLocal("Last Activity - User Name") = userName
                        End If

                        objFirstActivity = Nothing
                        objLastActivity = Nothing
                        objChangeLogCollection = Nothing
                    Catch ex As Exception
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFirstAndLastActivity()-1", Err.Number.ToString() & vbTab & Err.Description)
                    End Try
                End If    'End of changelog available user 
            End If   'End of Lastchange token available loop
            ' The row is sent through the adapter and then cleared, so `_reportTable` holds only
            ' this list's row between updates.
            Me._reportTable.Rows.Add(userRowLocal)
            Me._reportAdapter.Update(Me._reportTable)
            Me._reportTable.Rows.Clear()
            userRowLocal = Nothing
            ' retrieveTitleContine is a local set to False above, so this progress message is
            ' posted on every call, once per list.
            If Not retrieveTitleContine Then
                If (Me._scopeMode = 3) Then
                    Me.PerformAsyncOpStarted("Retrieving " + Me._reportLabel + " information for '" + Me._list.Title + "'", 0)
                Else
                    Me.PerformAsyncOpStarted("Retrieving " + Me._reportLabel + " information for '" + objSPList.ParentWeb.Title + "'", 0)
                End If
                retrieveTitleContine = True
            End If
        Catch ex As Exception
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFirstAndLastActivity()", Err.Number.ToString() & vbTab & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Works out the from and to dates of the change range from the report options in Common and
    ''' the change-log job's last run. It then builds start and end change tokens and an
    ''' SPChangeQuery and hands all three back by reference. objSPListchange must be supplied when
    ''' scopeType is ListScope and `_scopeMode` is not 3.
    ''' </summary>
    Private Sub BuildChangeQuery(ByVal wObjSPWeb As SPWeb, ByVal scopeType As ChangeKind, _
                                 ByRef regionLocalChangeToken As SPChangeToken, ByRef listLocalChangeToken As SPChangeToken, ByRef webChangeQuery As SPChangeQuery, Optional ByVal objSPListchange As SPList = Nothing)
        On Error GoTo Err_Handler
        Dim changeLogJobTiming As DateTime
        Dim lastChangeLogTaskExecutedTime As DateTime
        ' When the date range has not been changed, the days option is forced on, so the days
        ' branch below is taken.
        If (Not Common.IsReportDaysDateRangeChanged) Then
            Common.ReportDaysOptionSelected = True
        End If
        Dim changeLogEnabledWeb As Boolean = False
        ' The three locals after the URL are read back from this call, and every date below
        ' depends on them.
        Pelvera.PELMEDOR.Data.GetLastRunTimeOfChangeLogJob(wObjSPWeb.Url, lastChangeLogTaskExecutedTime, changeLogEnabledWeb, True, changeLogJobTiming)

        Dim diffDays As Integer = 0
        Dim today As DateTime = Now
        ' diffDays counts whole days since the job time, and the start candidate is one day after
        ' it. For example, a job 10 days and 6 hours ago gives diffDays 10 and a candidate 9 days
        ' and 6 hours ago.
        Dim t As TimeSpan = today.Subtract(changeLogJobTiming)
        diffDays = t.Days
        Dim latestChangeTakenTime As DateTime = changeLogJobTiming.AddDays(1)
        Me.ComputedStartDate = latestChangeTakenTime

        Dim ChangeQueryFromDate As DateTime
        Dim ChangeQueryToDate As DateTime

        If Common.ReportDaysOptionSelected Then
            ' `_reportDays` is refreshed from Common.ReportDays only when the range was changed
            ' and `_daysRangeLocked` is False.
            If Not Me._daysRangeLocked Then 'to avoid querying the reportdays from report config file for every item. 
                If Common.IsReportDaysDateRangeChanged Then
                    Me._reportDays = Common.ReportDays
                End If
            End If
            ' In days mode, with changeLogEnabledWeb the range starts at the web's creation.
            ' Otherwise, if the requested days reach back past the job time, the start is clamped
            ' to one day after the job: 30 days against diffDays 10 starts at the job time plus
            ' one day. 7 days instead starts 7 days before today's midnight, plus the time of day
            ' of the last task run.
            If (changeLogEnabledWeb) Then
                ChangeQueryFromDate = wObjSPWeb.Created
            ElseIf (Me._reportDays > diffDays) Then
                ChangeQueryFromDate = latestChangeTakenTime
            Else
                ChangeQueryFromDate = (Now().Date).AddDays(-(Me._reportDays))
                ChangeQueryFromDate = ChangeQueryFromDate.Add(lastChangeLogTaskExecutedTime.TimeOfDay)
            End If
            ChangeQueryToDate = Now()
        Else
            ' In date-range mode, the start is the job time itself when changeLogEnabledWeb is
            ' True. Otherwise it is the later of ReportStartDate and one day after the job, with
            ' the same-calendar-day case decided by time of day.
            If (changeLogEnabledWeb) Then
                ChangeQueryFromDate = changeLogJobTiming
            Else
                If (Common.ReportStartDate.Date = latestChangeTakenTime.Date) Then 'Sometimes the report start date has a time of day and sometimes not. 
                    If (Common.ReportStartDate < latestChangeTakenTime) Then
                        ChangeQueryFromDate = latestChangeTakenTime 'If reportstartdate is lesser than the latestchangetaken time then qFromDate is latestchangetakentime. i.e okay first run.
                    Else
                        ChangeQueryFromDate = Common.ReportStartDate.Add(lastChangeLogTaskExecutedTime.TimeOfDay)  'If reportstartdate changed from morning 09:00:00 to 10:20:00 then in 2'nd run this situation comes
                    End If
                Else
                    If (Common.ReportStartDate < latestChangeTakenTime) Then
                        ChangeQueryFromDate = latestChangeTakenTime
                    Else
                        ChangeQueryFromDate = Common.ReportStartDate
                    End If
                End If
            End If
            ' The end is moved to 23:59:59 local time on ReportEndDate's day, so the whole last
            ' day is included.
            ChangeQueryToDate = Common.ReportEndDate
            ChangeQueryToDate = New DateTime(ChangeQueryToDate.Year, ChangeQueryToDate.Month, ChangeQueryToDate.Day, 23, 59, 59, DateTimeKind.Local)
        End If

        ' Tokens take the list's scope and ID when `_scopeMode` is 3 or the scope is ListScope,
        ' and the web's otherwise. Each token is built from a date alone, marking where in the log
        ' to start and stop.
        If Me._scopeMode = 3 Then
            regionLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, Me._list.ID, ChangeQueryFromDate)
            regionLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, Me._list.ID, ChangeQueryFromDate)
            listLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, Me._list.ID, ChangeQueryToDate)
        ElseIf scopeType = ChangeKind.ListScope Then
            regionLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, objSPListchange.ID, ChangeQueryFromDate)
            listLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, objSPListchange.ID, ChangeQueryToDate)
        Else
            regionLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, wObjSPWeb.ID, ChangeQueryFromDate)
            listLocalChangeToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, wObjSPWeb.ID, ChangeQueryToDate)
        End If


        ' SPChangeQuery(False, True) starts with no object types and all change types, so only the
        ' object types switched on below are returned, with any kind of change.
        If scopeType = ChangeKind.ListScope Then
            webChangeQuery = New SPChangeQuery(False, True)
            webChangeQuery.List = True
            webChangeQuery.Item = True
            webChangeQuery.Field = True
            webChangeQuery.ContentType = True
            webChangeQuery.Alert = True
            webChangeQuery.File = True
            webChangeQuery.Folder = True
            webChangeQuery.Group = True
            webChangeQuery.User = True
            webChangeQuery.View = True
            webChangeQuery.ChangeTokenStart = regionLocalChangeToken
            webChangeQuery.ChangeTokenEnd = listLocalChangeToken
        Else
            ' Other scopes ask for item changes only, and no change type is selected until
            ' scopeType sets one: Add for None, Update for Modified, Delete for Deleted. Any other
            ' value leaves no change type selected.
            webChangeQuery = New SPChangeQuery(False, False)
            webChangeQuery.ChangeTokenStart = regionLocalChangeToken
            webChangeQuery.ChangeTokenEnd = listLocalChangeToken
            webChangeQuery.Item = True
            If (scopeType = ChangeKind.None) Then
                webChangeQuery.Add = True

            ElseIf (scopeType = ChangeKind.Modified) Then
                webChangeQuery.Update = True

            ElseIf (scopeType = ChangeKind.Deleted) Then
                webChangeQuery.Delete = True
            End If
        End If
        Exit Sub
' Errors are logged with the web URL, and execution resumes at the next statement, so the tokens
' or the query can be left unset when a step fails.
Err_Handler:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "()", Err.Number.ToString() & vbTab & Err.Description & vbTab & wObjSPWeb.Url)
        Resume Next
    End Sub
End Class
