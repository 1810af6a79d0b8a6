' Walks a SharePoint web, and in some modes its sub-webs, to collect change-log entries for
' created, modified or deleted items or list activity, writing one report row per changed item
' through a data adapter. RunReport resets the shared progress counters and either handles the
' single web or starts ProcessWebTree, which recurses through sub-webs. CollectChanges builds a
' change query, keeps the earliest change time in a shared setting, and hands the results to
' WriteChangeItems, which pages through changes by change token. EnumerateListIds separately walks
' lists filtered by template name to count them, build a list-ID condition, or write per-list
' data. _changeCount, _processedChanges, _completedWebs and _totalItems together drive the
' percent-complete value, so they are reset in RunReport before any walk starts.
Option Explicit On
Option Strict Off
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Running total of changes fetched during one report, across all pages and webs; it is the
    ''' denominator of the percent-complete value in WriteChangeItems.
    ''' </summary>
    Private _changeCount As Integer
    ''' <summary>
    ''' Number of changes iterated so far in the current report; reset alongside _changeCount in
    ''' RunReport.
    ''' </summary>
    Private _processedChanges As Integer

    ''' <summary>
    ''' Filters the lists by the template names in _listTemplateNames, either pipe-separated or
    ''' "All". Depending on the flags it adds matching lists to listCount, appends "ec.ListId='…' OR
    ''' " fragments to strListIDs, or writes each list through WriteChangeLogItemsInformationIntoDB.
    ''' When _scopeMode is 1 it recurses into every sub-web with the same mode.
    ''' </summary>
    Private Sub EnumerateListIds(ByVal web As Microsoft.SharePoint.SPWeb, ByVal lists As SPListCollection, ByRef strListIDs As String, Optional ByVal writeToDB As Boolean = False, Optional ByVal reportData As DataTable = Nothing, Optional ByRef countOnly As Boolean = False, Optional ByRef listCount As Integer = 0)

        ' A failing statement is logged with the web URL and execution resumes at the next
        ' statement, so one bad list does not stop the walk.
        On Error GoTo ErrorHandler

        If Not web Is Nothing Then

            If CommonFunctions2.IsValidUrl(web.Url, _daysRangeLocked, False, Nothing) = True Then


                ' With "All" no template filtering happens, and only the writeToDB path acts;
                ' listCount and strListIDs are left unchanged in this branch.
                If Not _listTemplateNames = "All" Then

                    Dim templateType As String = ""

                    Dim templates As SPListTemplateCollection = web.ListTemplates

                    Dim templateNames() As String

                    ' For example, "Tasks|Documents" splits into two names, and each is compared
                    ' with every template name on the web.
                    If _listTemplateNames.Contains("|") Then

                        templateNames = _listTemplateNames.Split("|"c)
                    Else
                        ' ReDim (1) gives two slots. The second stays Nothing and matches no
                        ' template name.
                        ReDim templateNames(1)
                        templateNames(0) = _listTemplateNames
                    End If

                    ' For each web template whose Name equals a requested name, its Type number
                    ' becomes the value compared with each list's BaseTemplate.
                    For Each template As SPListTemplate In templates

                        For i As Integer = 0 To templateNames.Length - 1

                            If template.Name = templateNames(i) Then

                                templateType = CStr(template.Type)

                                For Each list As SPList In lists

                                    If IsCancelRequested() = True Then Exit For

                                    ' Under Option Strict Off, the BaseTemplate enum is compared
                                    ' with the string template type through implicit conversion.
                                    If list.BaseTemplate = templateType Then

                                        If countOnly = True Then

                                            listCount += 1

                                        Else
                                            If writeToDB = True Then
                                                _completedWebs = _completedWebs + 1
                                                ' Per-list progress. For example, 3 completed out of
                                                ' _totalItems 12 gives 25.
                                                _percentComplete = ((_completedWebs * 100) / _totalItems)
                                                WriteChangeLogItemsInformationIntoDB(web, list, reportData)
                                            Else
                                                ' Each match adds " ec.ListId='<guid>' OR ". Trim
                                                ' only removes the outer spaces, so the accumulated
                                                ' text always ends with "OR".
                                                strListIDs += " ec.ListId='" + list.ID.ToString + "' OR "
                                                strListIDs = Trim(strListIDs)
                                            End If

                                        End If

                                    End If

                                Next
                                ' Cleared so the next matching template sets its own type.
                                templateType = ""
                            End If
                        Next

                    Next
                Else
                    If writeToDB = True Then
                        For Each list As SPList In lists
                            WriteChangeLogItemsInformationIntoDB(web, list, reportData)

                        Next

                    End If

                End If


                ' Only scope mode 1 descends into sub-webs; other modes stop at this web.
                If _scopeMode = 1 Then
                    For Each subWeb As SPWeb In web.Webs

                        ' On cancel, the sub-web returned by the Webs enumeration is closed and
                        ' disposed before leaving, because each such SPWeb holds resources this
                        ' loop owns.
                        If IsCancelRequested() = True Then
                            subWeb.Close()
                            subWeb.Dispose()
                            Exit Sub
                        End If

                        Dim subLists As SPListCollection = subWeb.Lists

                        If countOnly = True Then

                            ' listCount is passed ByRef, so counts from every sub-web add into the
                            ' caller's total; 0 converts to False for writeToDB.
                            EnumerateListIds(subWeb, subLists, "", 0, , True, listCount)

                        Else
                            If writeToDB = True Then

                                ' The integer 1 converts to True for writeToDB under Option Strict
                                ' Off.
                                EnumerateListIds(subWeb, subLists, "", 1, reportData)

                            Else

                                ' strListIDs is passed ByRef, so fragments from sub-webs append to
                                ' the same string as the parent's.
                                EnumerateListIds(subWeb, subLists, strListIDs)


                            End If
                        End If

                        ' Each sub-web is released after its subtree is done, whether it was
                        ' counted, listed or written.
                        If Not subWeb Is Nothing Then

                            subWeb.Close()
                            subWeb.Dispose()
                            subWeb = Nothing
                        End If


                    Next

                End If

            End If
        End If

        Exit Sub
ErrorHandler:
        ' Logs the error number, description and web URL tab-separated, then continues with the
        ' statement after the one that failed.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateListIDs()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next

    End Sub

    ''' <summary>
    ''' Resets all progress counters, then dispatches on _scopeMode. Modes 2 and 3 work on _web
    ''' alone, and mode 3 reads changes from _list in CollectChanges. Other modes size progress by
    ''' the site collection's web count and walk the web tree.
    ''' </summary>
    Private Sub RunReport(ByVal kind As ChangeKind)

        ' Any error in this dispatcher is skipped silently rather than logged.
        On Error Resume Next

        _totalItems = 0
        _percentComplete = 0
        _completedWebs = 0
        _changeCount = 0
        _processedChanges = 0

        ReportProgress("Working on '" & _siteUrl & "'", 0)

        If _scopeMode = 3 Or _scopeMode = 2 Then

            ' With a single unit of work, percent-complete reduces to processed changes over total
            ' changes times 100.
            _totalItems = 1

            If kind = ChangeKind.None Then
                CollectChanges(_web, ChangeKind.None)
            ElseIf kind = ChangeKind.ModifiedItems Then
                CollectChanges(_web, ChangeKind.ModifiedItems)
            ElseIf kind = ChangeKind.DeletedItems Then
                WriteDeletedItems(_web, kind)
            ElseIf kind = ChangeKind.ListActivity Then
                WriteListActivity(_web, kind)
            End If

        Else

            ' Every web in the site collection counts as one unit, so each web's share of the
            ' percentage is 100 divided by this count.
            _totalItems = _web.Site.AllWebs.Count
            ProcessWebTree(_web, kind)

        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless _scopeMode is 1. It handles this web for the requested kind, then visits
    ''' each sub-web. For ListActivity, sub-webs get WriteListActivity directly and their own
    ''' sub-webs are not visited.
    ''' </summary>
    Private Sub ProcessWebTree(ByVal web As SPWeb, ByVal kind As ChangeKind)

        On Error GoTo ErrorHandler

        If Not web Is Nothing Then

            ' Checked before any work so a cancel stops the recursion at the next web.
            If IsCancelRequested() = True Then Exit Sub

            If CommonFunctions2.IsValidUrl(web.Url, _daysRangeLocked, False, Nothing) = True Then

                If _scopeMode = 1 Then

                    If kind = ChangeKind.None Then
                        CollectChanges(web, ChangeKind.None)
                    ElseIf kind = ChangeKind.ModifiedItems Then
                        CollectChanges(web, ChangeKind.ModifiedItems)
                    ElseIf kind = ChangeKind.DeletedItems Then
                        WriteDeletedItems(web, kind)
                    ElseIf kind = ChangeKind.ListActivity Then
                        WriteListActivity(web, kind)
                    End If

                    Dim subWebs As SPWebCollection = web.Webs

                    For Each subWeb As SPWeb In subWebs

                        If IsCancelRequested() = True Then
                            ' The current sub-web is disposed before leaving so the enumeration
                            ' does not keep it open.
                            subWeb.Dispose()
                            Exit Sub
                        End If

                        If kind = ChangeKind.None Then
                            ProcessWebTree(subWeb, kind)
                        ElseIf kind = ChangeKind.ModifiedItems Then
                            ProcessWebTree(subWeb, kind)
                        ElseIf kind = ChangeKind.DeletedItems Then
                            ProcessWebTree(subWeb, kind)
                        ElseIf kind = ChangeKind.ListActivity Then
                            WriteListActivity(subWeb, kind)
                        End If

                        ' Each sub-web is disposed once its whole subtree has been processed.
                        subWeb.Dispose()

                    Next

                End If

            End If

        End If

        Exit Sub
ErrorHandler:
        ' Logged with the web URL, then execution resumes at the next statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteChangeLogItemsInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next

    End Sub

    ''' <summary>
    ''' BuildChangeQuery2 fills the tokens and query through ByRef arguments and returns whether a
    ''' query was built. Mode 3 reads changes from _list, and every other mode reads them from the
    ''' web.
    ''' </summary>
    Private Sub CollectChanges(ByVal web As SPWeb, ByVal kind As ChangeKind)

        Try

            Dim startToken As SPChangeToken = Nothing
            Dim endToken As SPChangeToken = Nothing
            Dim query As SPChangeQuery = Nothing

            Dim querySet As Boolean = BuildChangeQuery2(web, kind, startToken, endToken, query, Nothing)

            Dim changes As SPChangeCollection = Nothing


            If querySet = True Then

                If Not query Is Nothing Then

                    If _scopeMode = 3 Then

                        changes = _list.GetChanges(query)

                    Else

                        changes = web.GetChanges(query)

                    End If
                End If

                If Not changes Is Nothing Then

                    ' The shared "data available since" time keeps the earliest first-change time
                    ' seen across all webs. DateTime.MinValue on either side means unknown and is
                    ' never stored, and a later time never replaces an earlier one.
                    Dim firstChangeTime As System.DateTime = Pelvera.PELMEDOR.CommonFunctions.GetFirstChangeTime(changes)

                    If Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = DateTime.MinValue And firstChangeTime <> DateTime.MinValue Then

                        Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime

                    ElseIf Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate <> DateTime.MinValue And firstChangeTime <> DateTime.MinValue Then

                        If firstChangeTime < Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate Then

                            Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime

                        End If

                    End If

                    ' query and startToken are passed ByRef, so the paging in WriteChangeItems
                    ' advances this caller's token too.
                    WriteChangeItems(web, kind, changes, query, startToken)

                End If

            End If
            web = Nothing
            changes = Nothing


        Catch ex As Exception

            ' Failures are logged with the web URL and the report moves on to the next web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPChanges()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End Try

    End Sub

    Private Sub ScanChangeQueue()

        Try

            Dim changes As SPChangeCollection = Nothing

            Dim query As SPChangeQuery

            Dim web As SPWeb = Nothing

            changes = web.GetChanges()

            query = Nothing


            Do While changes.Count >= query.FetchLimit

            Loop

        Catch ex As Exception


        End Try


    End Sub

    ''' <summary>
    ''' Builds display-name-to-login lookups from the site users. For each change it then resolves
    ''' the list and item, fills one row, and writes it straight away through _reportAdapter.
    ''' Fetching repeats from the last change token until a page comes back smaller than
    ''' query.FetchLimit.
    ''' </summary>
    Private Sub WriteChangeItems(ByVal web As SPWeb, ByVal kind As ChangeKind, ByRef changes As SPChangeCollection, ByRef query As SPChangeQuery, ByRef startToken As SPChangeToken)

        ' Declared outside the loop and reset to 0 after every row, so one file's size is not
        ' carried into the next row.
        Dim sizeInMB As Double

        On Error GoTo ErrorHandler

        If Not changes Is Nothing Then
            Dim userLogins As New System.Collections.Hashtable
            Dim userIds As New System.Collections.Hashtable
            Dim intSPID As Integer = 0

            Dim lists As SPListCollection = web.Lists

            Dim strWebUrl As String = ""
            Dim strWebTitle As String = ""
            Dim strUserName As String = ""
            Dim strDisplayName As String = ""
            Dim strItemName As String = ""
            Dim strItemUrl As String = ""

            ' Grows with every page fetched, so the denominator of the percentage rises mid-run
            ' and the value can briefly fall back when a new page arrives.
            _changeCount = _changeCount + changes.Count

            ' If two users share a display name, the first login seen is kept.
            For Each siteUser As SPUser In web.SiteUsers
                If Not userLogins.Contains(siteUser.Name) Then
                    userLogins.Add(siteUser.Name, siteUser.LoginName)
                End If
                If Not userIds.Contains(siteUser.ID) Then
                    userIds.Add(siteUser.ID, siteUser.LoginName)
                End If
            Next

            strWebUrl = web.Url
            strWebTitle = web.Title
            If String.IsNullOrEmpty(_marqueeText) = False Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If
            Do

                If IsCancelRequested() = True Then Exit Sub

                Dim statusShown As Boolean = False
                For Each change As SPChange In changes

                    If IsCancelRequested() = True Then Exit Sub

                    _processedChanges = _processedChanges + 1

                    If _scopeMode = 1 Then

                        ' Mode 1 example: 50 processed of 200 changes with _totalItems 4 gives
                        ' 50/200*100/4 = 6.25. Otherwise, with _completedWebs 0 and _totalItems 1,
                        ' 50 of 200 gives 25.
                        _percentComplete = ((_processedChanges / _changeCount) * 100 / _totalItems)
                    Else
                        _percentComplete = (((_completedWebs) + (_processedChanges / _changeCount)) * 100 / _totalItems)
                    End If

                    ' The SPChange is treated as an SPChangeItem through implicit conversion under
                    ' Option Strict Off.
                    Dim changeItem As SPChangeItem = change

                    Dim changeList As SPList = Nothing

                    If _scopeMode = 3 Then
                        changeList = _list
                    Else

                        ' The list is looked up by the change's list GUID in the web's list
                        ' collection.
                        changeList = lists(changeItem.ListId)
                    End If

                    If Not changeList Is Nothing Then

                        'Check whether the incremental changes happening within the list or library that has been selected for report generation - start

                        Dim includeList As Boolean = True
                        If _scopeMode <> 3 Then
                            If Not _listTemplateNames = "All" Then
                                ' Outside single-list mode, changes are kept only for lists whose
                                ' template is among the selected ones, unless "All" is set.
                                includeList = MatchesListTemplate(web, changeList)
                            End If
                        End If
                        'Check whether the incremental changes happening within the list or library that has been selected for report generation - end

                        If includeList Then
                            Dim listItem As SPListItem = Nothing

                            intSPID = changeItem.Id

                            ' If the lookup fails, the error handler logs it and resumes, so
                            ' listItem stays Nothing and no row is written for that change.
                            listItem = changeList.GetItemById(intSPID)

                            If Not listItem Is Nothing Then

                                Dim index As DataRow = Nothing

                                index = _reportTable.NewRow()

                                index.Item("Web URL") = strWebUrl

                                index.Item("Web Title") = strWebTitle

                                If kind = ChangeKind.None Then

                                    index.Item("Created Date") = change.Time.ToLocalTime()

                                ElseIf kind = ChangeKind.ModifiedItems Then

                                    index.Item("Modified Date") = change.Time.ToLocalTime()

                                ElseIf kind = ChangeKind.DeletedItems Then
                                    index.Item("Deleted Date") = change.Time.ToLocalTime()
                                End If

                                strItemUrl = listItem.Url

                                ' Library items are named by their file name. List files use Title
                                ' and folders use Name, and an empty result falls back to Name.
                                If IsLibrary2(changeList) Then

                                    strItemName = listItem.Name
                                Else
                                    If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then

                                        strItemName = listItem.Title
                                    ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then

                                        strItemName = listItem.Name
                                    End If
                                End If

                                If String.IsNullOrEmpty(strItemName) Then
                                    strItemName = listItem.Name
                                End If

                                If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then

                                    ' File size is read only for the file-based list templates
                                    ' named in this condition.
                                    If changeList.BaseTemplate = SPListTemplateType.DocumentLibrary Or changeList.BaseTemplate = SPListTemplateType.PictureLibrary Or changeList.BaseTemplate = SPListTemplateType.XMLForm Or changeList.BaseTemplate = 130 Or changeList.BaseTemplate = 212 Or changeList.BaseTemplate = SPListTemplateType.WebPageLibrary Then

                                        If listItem.File.Exists Then

                                            ' Bytes are converted to MB and floored at 0.001. For
                                            ' example, 500 bytes is about 0.00048 and becomes
                                            ' 0.001, and 2048 bytes formats to ".002", which
                                            ' converts back to 0.002.
                                            Dim fileSizeMB As Double = listItem.File.TotalLength / 1048576

                                            If fileSizeMB < 0.001 Then

                                                fileSizeMB = 0.001

                                            End If

                                            sizeInMB = Format(fileSizeMB, "#.000")

                                        End If

                                    End If

                                End If


                                If kind = ChangeKind.None Then

                                    ' The Author field text has the form "12;#Site Owner"; Mid
                                    ' starts after the "#" and returns "Site Owner". Without a
                                    ' "#", InStr returns 0 and the whole string is kept.
                                    strDisplayName = Mid(listItem.Item("Author").ToString, InStr(listItem.Item("Author").ToString, "#") + 1)

                                ElseIf kind = ChangeKind.ModifiedItems Then

                                    strDisplayName = Mid(listItem.Item("Editor").ToString, InStr(listItem.Item("Editor").ToString, "#") + 1)
                                End If

                                If Not IsDBNull(strItemUrl) Then

                                    index.Item("Item URL") = strItemUrl
                                End If
                                If Not IsDBNull(strItemName) Then

                                    index.Item("Item Name") = strItemName
                                End If

                                If sizeInMB > 0 Then

                                    index.Item("Size (in MB)") = sizeInMB

                                End If

                                If Not String.IsNullOrEmpty(strDisplayName) Then

                                    strUserName = strDisplayName

                                    ' A known display name is mapped to its login; otherwise the
                                    ' user name column repeats the display name.
                                    If userLogins.ContainsKey(strDisplayName) Then

                                        strUserName = CStr(userLogins.Item(strDisplayName))

                                    End If
                                    If kind = ChangeKind.None Then

                                        index.Item("Created By - Display Name") = strDisplayName

                                        index.Item("Created By - User Name") = strUserName

                                        index.Item("Created Date") = change.Time.ToLocalTime()

                                    ElseIf kind = ChangeKind.ModifiedItems Then

                                        index.Item("Modified By - Display Name") = strDisplayName

                                        index.Item("Modified By - User Name") = strUserName

                                        index.Item("Modified Date") = change.Time.ToLocalTime()

                                    ElseIf kind = ChangeKind.DeletedItems Then

                                        index.Item("Deleted By - Display Name") = strUserName

                                        index.Item("Deleted By - User Name") = strUserName
                                        index.Item("Deleted Date") = change.Time.ToLocalTime()
                                    End If

                                End If

                                ' Each row is added, pushed to the database through the adapter,
                                ' and then cleared, so _reportTable holds at most one row at a
                                ' time.
                                _reportTable.Rows.Add(index)

                                _reportAdapter.Update(_reportTable)

                                _reportTable.Rows.Clear()

                                ' The status message is shown once per fetched page, because
                                ' statusShown resets at the start of each Do pass.
                                If statusShown = False Then

                                    If _scopeMode = 3 Then
                                        ReportProgress("Retrieving " & _reportLabel & " information for '" & _list.Title & "'", 0)
                                    Else
                                        ReportProgress("Retrieving " & _reportLabel & " information for '" & web.Title & "'", 0)
                                    End If
                                    statusShown = True
                                End If

                                strUserName = ""
                                strDisplayName = ""
                                strItemName = ""
                                strItemUrl = ""
                                sizeInMB = 0

                                If Not index Is Nothing Then
                                    index = Nothing
                                End If

                                listItem = Nothing

                            End If

                        End If

                    End If

                Next


                ' A short page means the change log is exhausted. For example, with FetchLimit
                ' 1000, a page of 1000 triggers another fetch from LastChangeToken, while a page
                ' of 437 ends the loop.
                If changes.Count < query.FetchLimit Then

                    Exit Do

                Else

                    startToken = changes.LastChangeToken

                    ' Moving the query's start token to the last change fetched makes the next
                    ' GetChanges return only newer changes.
                    query.ChangeTokenStart = startToken

                    changes = Nothing


                    If _scopeMode = 3 Then

                        changes = _list.GetChanges(query)

                        _changeCount = _changeCount + changes.Count
                    Else

                        changes = web.GetChanges(query)

                        _changeCount = _changeCount + changes.Count

                    End If

                End If

            Loop

            userLogins.Clear()
            userLogins = Nothing
            lists = Nothing


        End If

        Exit Sub
ErrorHandler:
        ' Logged with the web URL, then execution resumes at the statement after the failing one,
        ' which inside the loop moves on to the next step for the same change.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSPChangeItems()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next

    End Sub
End Class
