' Gathers item-level activity for a site or a single list from SharePoint change logs and
' recycle-bin data, and writes one report row per change into the shared report table.
' WriteChangeRows and AddDeletedItemRows walk SPChangeCollection batches. While a batch holds 1000
' or more changes, they query again from its last change token, and they check
' ShouldCancelCollection before each batch and each change. AddDeletedItemRows gets its change
' query from TryGetStartAndEndTokens and adds detail to each deletion from GetDeletedItemsTable,
' which queries every content database of the web application directly. AddListActivityRows hands
' each qualifying list to GetFirstAndLastActivity2. All of them build lookups from site users to
' login names and share _reportScope, _currentList, _listTemplateFilter, _reportTable,
' _reportAdapter and the change counters with the rest of the class.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region "Functions - GetListActivityInformation"


    ''' <summary>
    ''' Writes the changed items of a site or of the current list to the report table.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteChangeRows(ByVal iWeb As SPWeb, ByVal iActivityType As ReportScope, ByRef iSPChanges As SPChangeCollection, ByRef iChangeQuery As SPChangeQuery, ByRef iNewStartToken As SPChangeToken)
        ' dFileSize is declared outside the loop and reset to 0 only after a row is written, so it
        ' reaches a row only when the size step sets it for the current item.
        Dim dFileSize As Double
        ' With On Error GoTo L0 and Resume Next at the label, a failing statement is logged with
        ' the site URL and execution continues at the next statement, so one bad change does not
        ' stop the loop; a variable assigned on the failing line keeps its earlier value.
        On Error GoTo L0
        ' A Nothing collection writes no rows and leaves the change counters untouched.
        If Not (iSPChanges Is Nothing) Then
            Dim lLoginByDisplayName As Hashtable
            Dim lLoginById As Hashtable
            Dim lListColl As SPListCollection
            Dim iItemId As Integer = 0
            Dim sChangedBy As String = ""
            Dim sItemUrl As String = ""
            Dim sItemName As String = ""
            Dim sFinalChangedBy As String = ""
            lLoginByDisplayName = New Hashtable
            lLoginById = New Hashtable
            lListColl = iWeb.Lists
            Dim lChange As SPChange
            Dim lChangeItem As SPChangeItem
            Dim sSiteurl As String = ""
            Dim sWebTitle As String = ""

            Dim lSPUser As SPUser


            _changeCount += iSPChanges.Count

            ' The Contains checks keep the first login name seen for each display name and each
            ' user ID; later site users with the same name or ID are skipped instead of making Add
            ' throw.
            For Each lSPUser In iWeb.SiteUsers

                If Not lLoginByDisplayName.Contains(lSPUser.Name) Then
                    lLoginByDisplayName.Add(lSPUser.Name, lSPUser.LoginName)
                End If

                If Not lLoginById.Contains(lSPUser.ID) Then
                    lLoginById.Add(lSPUser.ID, lSPUser.LoginName)
                End If
            Next

            sSiteurl = iWeb.Url
            sWebTitle = iWeb.Title

            ' The task runner marquee is switched off only when a marquee text has been set.
            If String.IsNullOrEmpty(_marqueeText) = False Then
                TaskRunnerEvents.OnTaskRunnerMarquee(False)
            End If

            ' Each pass handles one batch of changes; the bottom of the loop decides whether
            ' another batch is fetched.
            While (True)


                ' Cancellation is checked before each batch and again before each change, and
                ' returning skips the cleanup at the end.
                If ShouldCancelCollection() Then
                    Return
                End If

                For Each lChange In iSPChanges

                    If ShouldCancelCollection() Then
                        Return
                    End If

                    _changesVisited = _changesVisited + 1

                    ' Every change is treated as an item change; if the cast fails, the error
                    ' handler logs it and resumes at the next statement.
                    lChangeItem = CType(lChange, SPChangeItem)

                    Dim spListItem As SPListItem
                    Dim spList As SPList = Nothing

                    ' When _reportScope is 3, every change is attributed to _currentList;
                    ' otherwise the list is looked up in the web's list collection by the change's
                    ' ListId.
                    If _reportScope = 3 Then
                        spList = _currentList
                    Else
                        spList = lListColl(lChangeItem.ListId)
                    End If


                    ' Changes whose list cannot be resolved produce no row.
                    If spList Is Nothing Then
                        Continue For
                    End If

                    Dim IsListItem As Boolean = True

                    'Content Rollup
                    If _reportScope <> 3 Then
                        ' The template filter applies only outside scope 3; with any value other
                        ' than "All", CheckListTemplate2 decides whether this list's changes are
                        ' reported.
                        If _listTemplateFilter <> "All" Then

                            IsListItem = CheckListTemplate2(iWeb, spList)
                        End If
                    End If

                    Dim statusShown As Boolean = False

                    If IsListItem Then
                        Dim newRow As DataRow
                        spListItem = Nothing
                        iItemId = lChangeItem.Id
                        ' spListItem is reset to Nothing first, so if GetItemById throws (for
                        ' example for an item no longer in the list), execution resumes with
                        ' spListItem still Nothing and the check below skips the change.
                        spListItem = spList.GetItemById(iItemId)
                        If Not spListItem Is Nothing Then
                            newRow = Nothing
                            newRow = _reportTable.NewRow


                            newRow("Web URL") = sSiteurl
                            newRow("Web Title") = sWebTitle

                            ' ReportScope.None is handled as a creation report, so its time goes
                            ' to "Created Date"; the same columns are set again below when a
                            ' changer name is found.
                            If iActivityType = ReportScope.None Then
                                newRow("Created Date") = lChangeItem.Time.ToLocalTime
                            ElseIf iActivityType = ReportScope.ModifiedItems Then
                                newRow("Modified Date") = lChangeItem.Time.ToLocalTime
                            ElseIf iActivityType = ReportScope.DeletedItems Then
                                newRow("Deleted Date") = lChangeItem.Time.ToLocalTime

                            End If

                            'Hyperlink
                            sItemUrl = spListItem.Url


                            ' Libraries use the file name, list items that are files use their
                            ' Title, and folders use their Name; an empty result falls back to
                            ' Name.
                            If IsLibrary2(spList) = True Then

                                sItemName = spListItem.Name
                            ElseIf spListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                sItemName = spListItem.Title
                            ElseIf spListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                sItemName = spListItem.Name
                            End If
                            If String.IsNullOrEmpty(sItemName) Then
                                sItemName = spListItem.Name
                            End If

                            If spListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                ' Size is computed only for file items in library-type templates,
                                ' and only when the file exists.
                                If spList.BaseTemplate = SPListTemplateType.DocumentLibrary Or spList.BaseTemplate = SPListTemplateType.PictureLibrary Or spList.BaseTemplate = SPListTemplateType.XMLForm Or spList.BaseTemplate = SPListTemplateType.DataConnectionLibrary Or spList.BaseTemplate = SPListTemplateType.HomePageLibrary Or spList.BaseTemplate = SPListTemplateType.WebPageLibrary Then

                                    'Caluclating Size
                                    If spListItem.File.Exists Then
                                        ' Bytes are divided by 1048576 to get megabytes, for
                                        ' example 5242880 bytes gives 5.0; 500 bytes gives about
                                        ' 0.00048, which is raised to the 0.001 floor.
                                        dFileSize = spListItem.File.TotalLength / 1048576 ' (1024*1024) TO CONVERT FROM BYES TO MB...

                                        If dFileSize < 0.001 Then
                                            dFileSize = 0.001
                                        End If
                                        ' Formatting with "#.000" rounds to three decimals, for
                                        ' example 2.34567 becomes 2.346.
                                        dFileSize = CDbl(Format(dFileSize, "#.000"))
                                    End If
                                End If
                            End If

                            'item author or editor
                            If iActivityType = ReportScope.None Then

                                ' The field value is cut after its first "#", so "12;#Some User"
                                ' gives "Some User"; without a "#", InStr returns 0, Mid starts at
                                ' 1 and the whole string is kept.
                                sChangedBy = Mid(spListItem("Author").ToString, InStr(spListItem("Author").ToString, "#") + 1)
                            ElseIf iActivityType = ReportScope.ModifiedItems Then

                                sChangedBy = Mid(spListItem("Editor").ToString, InStr(spListItem("Editor").ToString, "#") + 1)
                            End If
                            If IsDBNull(sItemUrl) = False Then
                                newRow.Item("Item URL") = sItemUrl
                            End If
                            If IsDBNull(sItemName) = False Then
                                newRow.Item("Item Name") = sItemName
                            End If

                            ' Because dFileSize is reset to 0 after each row, only items whose
                            ' size was computed get a size value.
                            If dFileSize > 0 Then
                                newRow.Item("Size (in MB)") = dFileSize
                            End If

                            If String.IsNullOrEmpty(sChangedBy) = False Then

                                sFinalChangedBy = sChangedBy

                                ' The display name is mapped to a login name through the site-user
                                ' lookup; when it has no match, the user-name column receives the
                                ' display name itself.
                                If lLoginByDisplayName.ContainsKey(sChangedBy) = True Then
                                    sFinalChangedBy = CStr(lLoginByDisplayName.Item(sChangedBy))
                                End If

                                If iActivityType = ReportScope.None Then
                                    newRow.Item("Created By - Display Name") = sChangedBy
                                    newRow.Item("Created By - User Name") = sFinalChangedBy
                                    newRow.Item("Created Date") = lChangeItem.Time.ToLocalTime
                                ElseIf iActivityType = ReportScope.ModifiedItems Then
                                    newRow.Item("Modified By - Display Name") = sChangedBy
                                    newRow.Item("Modified By - User Name") = sFinalChangedBy
                                    newRow.Item("Modified Date") = lChangeItem.Time.ToLocalTime
                                ElseIf iActivityType = ReportScope.DeletedItems Then
                                    newRow.Item("Deleted By - Display Name") = sFinalChangedBy
                                    newRow.Item("Deleted By - User Name") = sFinalChangedBy
                                    newRow.Item("Deleted Date") = lChangeItem.Time.ToLocalTime
                                End If
                            End If

                            ' The row is added, pushed to the database through
                            ' _reportAdapter.Update and then cleared, so _reportTable holds at
                            ' most one row at a time and the adapter's insert must cover these
                            ' columns.
                            _reportTable.Rows.Add(newRow)
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()

                            ' Per-item values are reset so they cannot carry into the next
                            ' change's row.
                            sFinalChangedBy = ""
                            sChangedBy = ""
                            sItemName = ""
                            sItemUrl = ""
                            dFileSize = 0
                            If Not newRow Is Nothing Then
                                newRow = Nothing
                            End If

                            spListItem = Nothing

                            'Retrieving part
                            If statusShown = False Then
                                If _reportScope = 3 Then
                                    ReportProgress("Retrieving " & _reportLabel & " information for '" & _currentList.Title & "'", 0)

                                Else
                                    ReportProgress("Retrieving " & _reportLabel & " information for '" & iWeb.Title & "'", 0)

                                End If
                                statusShown = True
                            End If
                        End If
                    End If

                Next

                ' A batch with fewer than 1000 changes is taken as the last one. Otherwise the
                ' next query starts at this batch's last change token, for example 1000 changes
                ' trigger another query and 240 end the loop. The new start token also reaches the
                ' caller through the ByRef parameters.
                If iSPChanges.Count < 1000 Then
                    Exit While
                Else

                    iNewStartToken = iSPChanges.LastChangeToken
                    iChangeQuery.ChangeTokenStart = iNewStartToken
                    iSPChanges = Nothing
                    If _reportScope = 3 Then
                        iSPChanges = _currentList.GetChanges(iChangeQuery)
                        ' Each follow-up batch is added to _changeCount, just as the first batch
                        ' was before the loop.
                        _changeCount += iSPChanges.Count
                    Else

                        iSPChanges = iWeb.GetChanges(iChangeQuery)
                        _changeCount += iSPChanges.Count


                    End If


                End If

            End While

            lLoginByDisplayName.Clear()
            lLoginByDisplayName = Nothing
            lListColl = Nothing
        End If
        Exit Sub
' Reached only when a statement fails; Resume Next returns to the statement after the one that
' failed.
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPChangeItems()", Err.Number & vbTab & Err.Description & vbTab & iWeb.Url)
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes the deleted items of a site or of the current list to the report table.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddDeletedItemRows(ByVal iWeb As SPWeb, ByVal iActivityType As ReportScope)
        ' Any failure not caught inside ends the whole method and is logged with the site URL in
        ' the Catch below.
        Try

            Dim colOfChangeObjects As SPChangeCollection
            Dim lLoginByDisplayName As Hashtable
            Dim lLoginById As Hashtable
            Dim dt As DataTable
            Dim colOfLists As SPListCollection
            Dim spList As SPList
            Dim sTimeZone As String
            Dim regSet As SPRegionalSettings
            Dim timeZone As SPTimeZone
            Dim sSiteurl As String
            Dim sWebTitle As String
            Dim sDeleteduserName As String

            Dim newChangeToken As SPChangeToken
            Dim changeQuery As SPChangeQuery
            Dim startChangeToken As SPChangeToken
            Dim bQueryCreated As Boolean

            lLoginByDisplayName = New Hashtable
            lLoginById = New Hashtable
            dt = New DataTable
            colOfLists = iWeb.Lists

            sTimeZone = ""
            regSet = iWeb.RegionalSettings
            timeZone = regSet.TimeZone

            sSiteurl = ""
            sWebTitle = ""
            sDeleteduserName = ""

            startChangeToken = Nothing
            newChangeToken = Nothing
            changeQuery = Nothing

            ' TryGetStartAndEndTokens fills the tokens and the change query through ByRef
            ' arguments; False means no query could be built, so no rows are written.
            bQueryCreated = TryGetStartAndEndTokens(iWeb, iActivityType, startChangeToken, newChangeToken, changeQuery, Nothing)

            If bQueryCreated = False Then
                Return
            End If

            ' Scope 3 reads changes from _currentList only; other scopes read changes from the
            ' whole web.
            If _reportScope = 3 Then
                colOfChangeObjects = _currentList.GetChanges(changeQuery)

            Else
                colOfChangeObjects = iWeb.GetChanges(changeQuery)
            End If
            If colOfChangeObjects Is Nothing Then
                Return
            End If

            ' Common.ChangeLogReportsDataAvailableSinceDate keeps the earliest first change time
            ' seen across calls, with Date.MinValue meaning unset. A stored day 10 is replaced by
            ' a first change on day 7 but kept against day 12, and a MinValue first change never
            ' alters it.
            Dim firstChangeTime As DateTime = CommonFunctions.GetFirstChangeTime(colOfChangeObjects)

            If Common.ChangeLogReportsDataAvailableSinceDate = Date.MinValue And Not (firstChangeTime = Date.MinValue) Then
                Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
            ElseIf Common.ChangeLogReportsDataAvailableSinceDate <> Date.MinValue And Not (firstChangeTime = Date.MinValue) Then
                If firstChangeTime < Common.ChangeLogReportsDataAvailableSinceDate Then
                    Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                End If
            End If


            ' The recycle-bin details for this web are loaded once per call and matched to each
            ' change by its unique ID below.
            dt = GetDeletedItemsTable(iWeb)
            Dim lSiteUsers As SPUserCollection
            lSiteUsers = iWeb.SiteUsers
            Dim lSPUser As SPUser


            ' Both lookups keep the first login name seen for each user ID and each display name.
            For Each lSPUser In iWeb.SiteUsers

                If Not lLoginById.Contains(lSPUser.ID) Then
                    lLoginById.Add(lSPUser.ID, lSPUser.LoginName)
                End If

                If Not lLoginByDisplayName.Contains(lSPUser.Name) Then
                    lLoginByDisplayName.Add(lSPUser.Name, lSPUser.LoginName)
                End If
            Next

            sSiteurl = iWeb.Url
            sWebTitle = iWeb.Title


            While True

                If ShouldCancelCollection() Then
                    Return
                End If

                For Each lChange As SPChange In colOfChangeObjects

                    If ShouldCancelCollection() Then
                        Return
                    End If

                    _changesVisited = _changesVisited + 1
                    ' This cancellation check jumps to the cleanup label instead of returning, so
                    ' the lookups are cleared.
                    If ShouldCancelCollection() Then
                        GoTo ExitForDelvedChangeItem
                    End If

                    Dim lChangeItem As SPChangeItem
                    lChangeItem = CType(lChange, SPChangeItem)

                    'Get the list of the deleted item
                    spList = Nothing
                    ' A failed list lookup is logged and leaves spList Nothing, so that change is
                    ' skipped.
                    Try

                        If _reportScope = 3 Then
                            spList = _currentList

                        Else
                            spList = colOfLists(lChangeItem.ListId)
                        End If

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPDeletedItems()", ex.Message)

                    End Try

                    Dim statusShown As Boolean = False

                    If Not spList Is Nothing Then

                        Dim bIsItListItem As Boolean = True

                        If _reportScope <> 3 Then

                            'Content Rollup
                            If _listTemplateFilter <> "All" Then
                                bIsItListItem = CheckListTemplate2(iWeb, spList)
                            End If

                        End If
                        If bIsItListItem = True Then
                            ' A row is written even when no recycle-bin match is found; it then
                            ' carries only the web URL, web title and deleted date.
                            Dim newRow As DataRow = Nothing
                            newRow = _reportTable.NewRow

                            newRow("Web URL") = sSiteurl
                            newRow("Web Title") = sWebTitle

                            Dim dr() As DataRow
                            Dim lDRRow As DataRow
                            Dim sFirstName As String

                            sFirstName = ""
                            If Not dt Is Nothing Then
                                ' The change's UniqueId is matched as a string against the Id
                                ' column, which comes from the document ID in
                                ' GetDeletedItemsTable.
                                dr = dt.Select("Id='" & lChangeItem.UniqueId.ToString & "'")
                                If Not dr Is Nothing And dr.Length > 0 Then
                                    lDRRow = dr(0)

                                    If Not lDRRow Is Nothing Then
                                        If IsDBNull(lDRRow("DirName")) = False Then
                                            ' The item URL is built as the directory name plus "/"
                                            ' plus the title, for example "Shared Documents" and
                                            ' "a.docx" give "Shared Documents/a.docx".
                                            newRow.Item("Item URL") = lDRRow("DirName") & "/" & lDRRow("title")
                                        End If

                                        If IsDBNull(lDRRow("title")) = False Then
                                            newRow.Item("Item Name") = lDRRow("title")
                                        End If
                                        If spList.BaseTemplate = SPListTemplateType.DocumentLibrary Or spList.BaseTemplate = SPListTemplateType.PictureLibrary Or spList.BaseTemplate = SPListTemplateType.XMLForm Or spList.BaseTemplate = SPListTemplateType.DataConnectionLibrary Or spList.BaseTemplate = SPListTemplateType.HomePageLibrary Or spList.BaseTemplate = SPListTemplateType.WebPageLibrary Then
                                            If IsDBNull(lDRRow("size")) = False Then
                                                Dim dLengthOfFile As Decimal
                                                ' Bytes become megabytes and are rounded to three
                                                ' decimals, for example 3500000 bytes gives 3.338;
                                                ' 100 bytes passes the greater-than-zero check
                                                ' before rounding and is then written as 0.
                                                dLengthOfFile = CDec(lDRRow("size") / 1048576)
                                                If dLengthOfFile > 0 Then
                                                    dLengthOfFile = Math.Round(dLengthOfFile, 3)
                                                    newRow.Item("Size (in MB)") = dLengthOfFile
                                                End If
                                            End If
                                        End If

                                        Dim iUserId As Integer
                                        Dim sDeletedGivenName As String
                                        iUserId = 0
                                        sDeletedGivenName = ""

                                        'Deleted By
                                        iUserId = CInt(lDRRow("deleteuserid"))

                                        If lLoginById.Contains(iUserId) Then
                                            sDeleteduserName = CStr(lLoginById(iUserId))


                                            If Not IsDBNull(sDeleteduserName) Then
                                                newRow.Item("Deleted By - User Name") = sDeleteduserName
                                                sDeletedGivenName = sDeleteduserName.Substring(sDeleteduserName.IndexOf("\") + 1)
                                                newRow.Item("Deleted By - Display Name") = sDeletedGivenName
                                            End If
                                        End If

                                        'Created By
                                        Dim iAuthorId As Integer = 0
                                        ' The author's login name is written only when the ID
                                        ' matches a site user; the display-name column for the
                                        ' creator is left empty.
                                        iAuthorId = CInt(lDRRow("AuthorId"))
                                        If lLoginById.Contains(iAuthorId) Then

                                            newRow.Item("Created By - User Name") = lLoginById.Item(iAuthorId)

                                        End If
                                        newRow("Created Date") = CDate(lDRRow("TimeCreated")).ToLocalTime
                                        ' Columns 7 and 8 are the two unnamed subquery columns of
                                        ' the recycle-bin query: the latest event time and the
                                        ' ModifiedBy value taken from the event cache for the
                                        ' document.
                                        If IsDBNull(lDRRow(7)) = False Then

                                            newRow("Last Modified Date") = CDate(lDRRow(7)).ToLocalTime
                                        End If


                                        'Modified by

                                        If IsDBNull(lDRRow(8)) = False Then
                                            ' ModifiedBy is looked up as a display name, so only
                                            ' values that match a site user's Name fill the
                                            ' user-name column.
                                            If lLoginByDisplayName.Contains(lDRRow(8)) = True Then
                                                newRow.Item("Last Modified By - User Name") = lLoginByDisplayName.Item(lDRRow(8))
                                            End If
                                        End If
                                        iUserId = 0
                                        sDeleteduserName = ""
                                        lDRRow = Nothing

                                    End If
                                    dr = Nothing
                                End If
                            End If

                            ' The deleted date always comes from the change log, whether or not a
                            ' recycle-bin match was found.
                            newRow("Deleted Date") = lChangeItem.Time.ToLocalTime

                            _reportTable.Rows.Add(newRow)
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()

                            If statusShown = False Then
                                ReportProgress("Retrieving " & _reportLabel & " information for '" & iWeb.Title & "'", 0)
                                statusShown = True
                            End If

                            If Not newRow Is Nothing Then
                                newRow = Nothing
                            End If


                        End If
                    End If

                Next

                ' Paging works as in WriteChangeRows: a batch of 1000 or more triggers another
                ' query from its last change token.
                If colOfChangeObjects.Count < 1000 Then
                    Exit While
                Else
                    startChangeToken = colOfChangeObjects.LastChangeToken
                    changeQuery.ChangeTokenStart = startChangeToken
                    colOfChangeObjects = Nothing
                    If _reportScope = 3 Then
                        colOfChangeObjects = _currentList.GetChanges(changeQuery)
                        _changeCount += colOfChangeObjects.Count

                    Else
                        colOfChangeObjects = iWeb.GetChanges(changeQuery)
                        _changeCount += colOfChangeObjects.Count


                    End If

                End If

            End While

' Reached after the last batch or by the GoTo on cancellation; the lookups and references are
' released here.
ExitForDelvedChangeItem:
            lLoginById.Clear()
            lLoginById = Nothing
            lLoginByDisplayName.Clear()
            lLoginByDisplayName = Nothing

            dt = Nothing


            colOfLists = Nothing
            iWeb = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPDeletedItems()", Err.Number & vbTab & Err.Description & vbTab & iWeb.Url)

        End Try
    End Sub


    ''' <summary>
    ''' Function gets the deleted items of a site from the recycle bin of the content databases.
    ''' </summary>
    ''' <param name="iWeb">The site whose deleted items are read.</param>
    ''' <remarks></remarks>
    Private Function GetDeletedItemsTable(ByVal iWeb As SPWeb) As DataTable

        Dim Conn As SqlConnection = Nothing
        Dim da As SqlDataAdapter = Nothing
        Dim strContentStoreCS As String = ""
        Dim strSqlSelect As String = ""
        Dim strSqlWhere As String = ""


        Dim lHash As New Hashtable

        Dim dsAllQueryOutput As New DataTable
        Dim spWebApp As SPWebApplication = Nothing

        ' Errors are logged and execution resumes at the next statement, so a content database
        ' that fails to open or query adds no rows and the loop moves on.
        On Error GoTo L0

        spWebApp = iWeb.Site.WebApplication

        ' Each recycle-bin entry is joined to its document row for the given web. Two correlated
        ' subqueries pick, for that document, the event-cache time and ModifiedBy of the latest
        ' event with a fixed event type.
        strSqlSelect = "select d.id,rb.title,d.DirName,rb.deleteuserid,d.size,d.TimeCreated,rb.AuthorId,(select top 1 eventtime from eventcache where docid=d.id and eventtype=8194 and eventtime = (select max(eventtime) from eventcache where docid=d.id and eventtype=8194)),(select top 1 ModifiedBy from eventcache where docid=d.id and eventtype=8194 and eventtime = (select max(eventtime) from eventcache where docid=d.id and eventtype=8194)) from Recyclebin rb inner join alldocs d on rb.docid=d.id and d.webid=@WebId"

        ' Every content database of the web application is queried, because the web's data may sit
        ' in any of them.
        If spWebApp.ContentDatabases.Count > 0 Then
            Dim spContDb As SPContentDatabase
            For Each spContDb In spWebApp.ContentDatabases
                strContentStoreCS = spContDb.DatabaseConnectionString

                Conn = New SqlConnection(strContentStoreCS)

                Conn.Open()


                If Not Conn Is Nothing And Conn.State = ConnectionState.Open Then
                    Dim dtTemp As New DataTable
                    ' The adapter gets the connection string rather than Conn, so it opens its own
                    ' connection; Conn is used only to check that the database can be opened.
                    da = New SqlDataAdapter(strSqlSelect, strContentStoreCS)
                    ' The web ID is passed as a parameter so that only this web's deleted
                    ' documents are returned.
                    da.SelectCommand.Parameters.AddWithValue("@WebId", iWeb.ID)

                    da.Fill(dtTemp)

                    ' The first merge into the empty result gives it dtTemp's columns; merges from
                    ' later databases append their rows.
                    dsAllQueryOutput.Merge(dtTemp, True)
                    dtTemp = Nothing
                    Conn.Close()

                    Conn = Nothing
                End If
                strContentStoreCS = ""
            Next
            spWebApp = Nothing
        End If

        strSqlSelect = ""

        da = Nothing

        ' With no content databases, the empty table is returned.
        Return dsAllQueryOutput

' Reached only on error; after logging, Resume Next continues with the statement after the failing
' one.
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetTitleAndUrlOfDeletedItems()", Err.Number & vbTab & Err.Description, iWeb.Url)
        Resume Next

    End Function

    ''' <summary>
    ''' Writes first-and-last activity rows: in scope 3 only for _currentList, otherwise for each
    ''' list of the web that passes the template filter, with both user lookups passed to
    ''' GetFirstAndLastActivity2.
    ''' </summary>
    Private Sub AddListActivityRows(ByVal iWeb As SPWeb, ByVal iActivityType As ReportScope)
        ' Errors are logged with the site URL and execution resumes at the next statement, so a
        ' failing list does not stop the others.
        On Error GoTo L0

        Dim lLoginByDisplayName As New Hashtable
        Dim lLoginById As New Hashtable

        Dim lSPUser As SPUser
        ' The first login name seen for each display name and each user ID is kept.
        For Each lSPUser In iWeb.SiteUsers
            If Not lLoginByDisplayName.Contains(lSPUser.Name) Then
                lLoginByDisplayName.Add(lSPUser.Name, lSPUser.LoginName)
            End If
            If Not lLoginById.Contains(lSPUser.ID) Then
                lLoginById.Add(lSPUser.ID, lSPUser.LoginName)
            End If
        Next
        Dim IsListItem As Boolean
        Dim iCount As Integer
        Dim iTotalCount As Integer
        If _reportScope = 3 Then
            GetFirstAndLastActivity2(_currentList, lLoginByDisplayName, lLoginById)
        Else
            iCount = 0
            iTotalCount = iWeb.Lists.Count

            Dim xSPList As SPList
            For Each xSPList In iWeb.Lists

                IsListItem = True

                ' Cancellation is checked before each list, and returning skips releasing the
                ' lookups.
                If ShouldCancelCollection() Then
                    Return
                End If

                iCount = iCount + 1
                'Content Rollup
                If _listTemplateFilter <> "All" Then
                    ' With any filter value other than "All", CheckListTemplate2 decides whether
                    ' the list is reported.
                    IsListItem = CheckListTemplate2(iWeb, xSPList)
                End If

                If IsListItem Then

                    GetFirstAndLastActivity2(xSPList, lLoginByDisplayName, lLoginById)


                End If
            Next
        End If

        lLoginByDisplayName = Nothing
        lLoginById = Nothing
        Exit Sub

L0:
        ' Logs under the GetListActivityInformation name, then Resume Next returns to the
        ' statement after the failing one.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListActivityInformation()", Err.Number & vbTab & Err.Description & vbTab & iWeb.Url)
        Resume Next
    End Sub

#End Region



End Class
