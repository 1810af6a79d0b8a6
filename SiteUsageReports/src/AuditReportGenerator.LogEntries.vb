' Gathers figures for list usage and audit reports from SharePoint webs and from IIS log files.
' The counting helpers walk a web and, for lists when _reportScope is 1, its sub-webs, adding into
' running totals that the caller owns. WriteListVisitsToDb and WriteDeletedItemsToDb turn one log
' hit each into a row of _reportTable and push it at once with _reportAdapter.Update; both keep
' only URLs under _currentList's root folder, so _currentWeb and _currentList must be set before
' either is called. For log files, NeedsLogProcessing filters by last write date, and
' ProcessLogFile hands each file to ReadAndSplitLogEntries, which cuts it at every #Fields header
' into numbered files written by CopyLogFilesToSettings. OnProcessStart runs the whole collection
' inside the status updater's start event, and OnProcessCancel sets the flags that the collection
' code checks.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Workflow
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports Pelvera.PELMEDOR

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region " Declarations "

#End Region


#Region " Get Lists Count Associated with Web and its Sub webs "

    ''' <summary>
    ''' With "All" it counts every list except the web template, list template and web part
    ''' catalogs; with any other value it looks up the template whose Name equals
    ''' _listTemplateFilter, not sListSelection, and counts lists whose BaseTemplate equals that
    ''' template's Type. Example: starting from 0 with scope 1, a web with four lists, one of them
    ''' the web part catalog, and one sub-web with two lists gives 3 + 2 = 5.
    ''' </summary>
    Public Function CountListsByTemplate(ByVal oSPWeb As SPWeb, ByVal sListSelection As String) As Double

        ' The handler logs the error with the web URL, and Resume Next carries on at the statement
        ' after the failing one, so one bad list or sub-web does not end the count.
        On Error GoTo ErrorHandler

        Dim oSPList As SPList
        Dim oTemplates As SPListTemplateCollection
        Dim oTemplate As SPListTemplate
        Dim oSPLists As SPListCollection
        Dim oSPWebSubWeb As SPWeb
        Dim sTemplate As String

        If sListSelection = "All" Then
            oSPLists = oSPWeb.Lists

            If Not oSPLists Is Nothing Then
                For Each oSPList In oSPLists
                    If Not (oSPList.BaseTemplate = SPListTemplateType.WebTemplateCatalog) And Not (oSPList.BaseTemplate = SPListTemplateType.ListTemplateCatalog) And Not (oSPList.BaseTemplate = SPListTemplateType.WebPartCatalog) Then
                        ' _matchingListCount is a field, not a local. Counts add onto whatever it
                        ' already held, and recursive calls for sub-webs add into the same
                        ' total, so reset it before a fresh count.
                        _matchingListCount += 1
                    End If
                Next
                oSPLists = Nothing
            End If
        Else
            oSPLists = oSPWeb.Lists

            oTemplates = oSPWeb.ListTemplates
            sTemplate = Nothing

            For Each oTemplate In oTemplates
                If oTemplate.Name = _listTemplateFilter Then
                    ' Type is stored in a String here, and the comparison below relies on VB's
                    ' implicit conversion between that string and the list's BaseTemplate value.
                    sTemplate = oTemplate.Type

                    Exit For
                End If
            Next

            For Each oSPList In oSPLists
                ' Only this template branch checks for a cancel request; the "All" branch always
                ' walks the whole list collection.
                If ShouldCancelCollection() Then
                    Exit For
                End If
                If oSPList.BaseTemplate = sTemplate Then
                    _matchingListCount += 1
                End If
            Next
            oSPLists = Nothing
        End If

        If Not (oSPLists Is Nothing) Then
            oSPLists = Nothing
        End If

        ' Sub-webs are opened by enumerating Webs, so each one is disposed right after its own
        ' recursive count has added into the shared total.
        If _reportScope = 1 Then
            For Each oSPWebSubWeb In oSPWeb.Webs
                CountListsByTemplate(oSPWebSubWeb, sListSelection)
                oSPWebSubWeb.Dispose()
            Next
        End If
        ' The result is the shared running total, so the top-level call returns the sum for the
        ' web and every sub-web it visited.
        CountListsByTemplate = _matchingListCount
        Exit Function

ErrorHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetAllListCount()", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
        Resume Next
    End Function

#End Region

#Region " Get Lists Count of Lists Items within a Folder and Files "

    ''' <summary>
    ''' Counts files in the folder and in all its subfolders, skipping any subfolder named Forms
    ''' regardless of case. Example: 3 files at the top, subfolder A with 2, Forms with 5 and A/B
    ''' with 4 gives 9.
    ''' </summary>
    Public Function CountFolderFiles(ByVal oSPFolder As SPFolder) As Object

        ' itemCount is a local that starts at 0 on every call, so each call returns only its own
        ' subtree; the Long is returned as Object and the recursive call converts it back with
        ' CLng.
        Dim itemCount As Long
        Dim oSubFolder As SPFolder
        itemCount += oSPFolder.Files.Count
        For Each oSubFolder In oSPFolder.SubFolders
            ' The skip applies at every depth and drops the whole Forms subtree, not only the
            ' files directly inside it.
            If oSubFolder.Name.ToUpper <> "FORMS" Then
                itemCount += CLng(CountFolderFiles(oSubFolder))
            End If
        Next
        CountFolderFiles = itemCount
    End Function

#End Region

#Region " Get the Lines Count of Log Files "
    ''' <summary>
    ''' Counts records by reading the shared _logReader until it reaches its end or _hasResults
    ''' turns false, so afterwards the reader sits at its end. An empty log, or _hasResults already
    ''' false, gives 0; on an error the handler logs it and returns Nothing, which for a Double is
    ''' 0, discarding the lines counted so far.
    ''' </summary>
    Public Function CountLogLines() As Double
        On Error GoTo ErrorHandler
        Dim lines_handled As Double = 0
        While (Not (_logReader.AtEndOfLog)) And (_hasResults)
            lines_handled += 1
            _logReader.ReadLogRecord()
        End While
        Return lines_handled
ErrorHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetLogFileLinesCount()", Err.Number & vbTab & Err.Description & vbTab)
        Return Nothing
    End Function
#End Region

#Region " Getting the Workflow Status "
    ''' <summary>
    ''' For Completed the answer comes only from oWorkflow.IsCompleted. For any other status it
    ''' looks for a WorkflowStatus field whose title equals the workflow association's name,
    ''' ignoring case, and compares the item's stored value with the requested status. The two
    ''' retrying statuses also accept their non-retrying form, so asking for ErrorOccurredRetrying
    ''' matches an item holding ErrorOccurred. An error, such as a value that cannot convert, is
    ''' logged and gives False.
    ''' </summary>
    Public Function MatchesWorkflowStatus(ByRef oWorkflowStatus As SPWorkflowStatus, ByRef foundItem As SPListItem, ByRef oWorkflow As SPWorkflow) As Boolean
        Dim status As SPWorkflowStatus
        Dim valWorkflowStatus As Boolean
        valWorkflowStatus = False
        On Error GoTo ErrorHandler
        If oWorkflowStatus.ToString = SPWorkflowStatus.Completed.ToString Then
            If oWorkflow.IsCompleted Then
                valWorkflowStatus = True
            Else
                valWorkflowStatus = False
            End If
        Else
            For Each fld As SPField In foundItem.Fields
                If fld.Type.ToString = SPFieldType.WorkflowStatus.ToString And fld.Title.ToLower = oWorkflow.ParentAssociation.Name.ToLower Then
                    ' The field value's text is converted to SPWorkflowStatus by VB's implicit
                    ' conversion; if no field matches, the loop ends with the result still False.
                    status = foundItem.Item(fld.Id).ToString
                    If oWorkflowStatus.ToString = status.ToString Then
                        valWorkflowStatus = True
                        Exit For
                    ElseIf oWorkflowStatus = SPWorkflowStatus.FailedOnStartRetrying Then
                        If status = SPWorkflowStatus.FailedOnStart Then
                            valWorkflowStatus = True
                            Exit For
                        Else
                            If status = SPWorkflowStatus.FailedOnStartRetrying Then
                                valWorkflowStatus = True
                                Exit For
                            End If
                        End If
                    ElseIf oWorkflowStatus = SPWorkflowStatus.ErrorOccurredRetrying Then
                        If status = SPWorkflowStatus.ErrorOccurred Then
                            valWorkflowStatus = True
                            Exit For
                        ElseIf status = SPWorkflowStatus.ErrorOccurredRetrying Then
                            valWorkflowStatus = True
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        Return valWorkflowStatus
ErrorHandler:

        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetWorkflowStatus()", Err.Number & vbTab & Err.Description & vbTab)
        Return False
    End Function
#End Region

#Region " Get Sub Websites Count "

    ''' <summary>
    ''' Adds the number of direct child webs and then recurses into each, so nSubWebsCount gains
    ''' every descendant web but not oSPWeb itself. It adds onto the caller's starting value.
    ''' Example: a root with two children, one of which has three children, adds 2 + 3 = 5. An
    ''' exception is logged and stops the walk at that level, keeping what was already added.
    ''' </summary>
    Public Sub CountSubWebs(ByVal oSPWeb As SPWeb, ByRef nSubWebsCount As Integer)

        Try
            If oSPWeb.Webs.Count > 0 Then
                nSubWebsCount += oSPWeb.Webs.Count
                Dim tempWeb As SPWeb
                For Each tempWeb In oSPWeb.Webs
                    CountSubWebs(tempWeb, nSubWebsCount)
                    ' Each child web comes from enumerating Webs, so it is disposed once its own
                    ' subtree has been counted.
                    tempWeb.Dispose()
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetSubWebsCount()", ex.Message)
        End Try

    End Sub

#End Region

#Region " Create Entries while selecting List "

#Region "Processing ProcessStatus Update Event"

    ''' <summary>
    ''' Sets both _cancelRequested and Common.IsCancelNeeded so the collection code stops at its
    ''' next check, and turns off CanCancel so the cancel cannot be requested a second time.
    ''' </summary>
    Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles StatusUpdater.ProcessCancel

        ReportProgress("Canceling...", 0)
        _cancelRequested = True
        StatusUpdater.CanCancel = False
        Common.IsCancelNeeded = True
        e.Cancel = False
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")

    End Sub

    ''' <summary>
    ''' The whole collection runs synchronously inside this handler, with UniversalUpdater attached
    ''' under the process name for its duration and detached afterwards.
    ''' </summary>
    Private Sub OnProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles StatusUpdater.ProcessStart
        UniversalUpdater.Attach(StatusUpdater, e.ProcessName)
        StatusUpdater.CanCancel = True

        CollectListReportData2()

        UniversalUpdater.Detach()

    End Sub

#End Region

#Region " Collecting the visited Items information of each list"

    ''' <summary>
    ''' sQueryString is the request query string without "?", and osURL is the request path.
    ''' Only requests under the current list's root folder produce a row. Each row goes to the
    ''' database through _reportAdapter.Update straight away, one update per visit.
    ''' </summary>
    Public Sub WriteListVisitsToDb(ByVal sQueryString As String, ByVal osURL As String, ByVal sVisitedBy As String, ByVal dVisitDate As DateTime, ByVal dVisitTime As DateTime)
        Dim nListItemId As Integer

        On Error GoTo ErrorHandler
        ' Either cancel flag stops the method before any row is built, and CancelProcess is called
        ' again for every visit that arrives after the cancel.
        If (StatusUpdater.IsCancelRequested = True Or _cancelRequested = True) Then
            StatusUpdater.CancelProcess()
            Return
        End If

        ' A slash is added to both sides, so a path equal to the root folder matches while a
        ' sibling sharing a prefix does not. Example: with root /Lists/Tasks, "/Lists/Tasks2/a/"
        ' does not start with "/Lists/Tasks/".
        If ((System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(osURL, True))) & "/").StartsWith(_currentList.RootFolder.ServerRelativeUrl & "/")) Then

            Dim oRow As DataRow
            Dim sAction As String
            Dim bViewFound As Boolean
            Dim sVisitUrl As String

            oRow = _reportTable.NewRow

            sVisitUrl = ""

            oRow.Item("Web URL") = _currentWeb.Url
            oRow.Item("Web Title") = _currentWeb.Title
            oRow.Item("List Name") = _currentList.Title
            oRow.Item("Front-end Web Server") = Common.SharePointWebServerName

            Dim sListItemTitle As String = ""
            Dim sListItemParentUrl As String = ""

            bViewFound = False

            If Not String.IsNullOrEmpty(sQueryString) Then

                ' A query starting with RootFolder= names a folder, and ParseFolderQuery fills in
                ' the parent URL, title and item id from it.
                If sQueryString.StartsWith("RootFolder=") Then
                    ParseFolderQuery(sQueryString, sListItemParentUrl, sListItemTitle, nListItemId)
                    bViewFound = True

                ElseIf sQueryString.StartsWith("View=") Or sQueryString.StartsWith("FolderCTID=") Then

                    If sQueryString.Contains("RootFolder=") Then
                        ParseFolderQuery(sQueryString, sListItemParentUrl, sListItemTitle, nListItemId)
                    Else
                        Dim ViewIDString As String = ""

                        Dim sViewQuery As String = sQueryString
                        ' When the query starts with FolderCTID=, the view id is taken from a
                        ' later &View= parameter. Example: "FolderCTID=0x01&View=x" leaves
                        ' sViewQuery as "View=x".
                        If Not sQueryString.StartsWith("View=") AndAlso sQueryString.Contains("&View=") Then
                            sViewQuery = sQueryString.Substring(sQueryString.IndexOf("&View=") + 1)
                        End If

                        If sViewQuery.Contains("&") Then
                            ' The view id is the View parameter: text up to the next "&",
                            ' minus the five characters of "View=", with encoded braces
                            ' removed and "%2d" turned into "-".
                            ViewIDString = sViewQuery.Substring(0, sViewQuery.IndexOf("&"))
                        Else
                            ViewIDString = sViewQuery
                        End If

                        ViewIDString = ViewIDString.Substring(5)
                        ViewIDString = ViewIDString.Replace("%7b", "")
                        ViewIDString = ViewIDString.Replace("%7d", "")
                        ViewIDString = ViewIDString.Replace("%2d", "-")

                        ' An id that is not a valid GUID raises an error here; the handler logs it
                        ' and resumes at the next statement.
                        Dim sPVGuid As New Guid(ViewIDString)
                        Dim oPV As SPView
                        oPV = _currentList.Views(sPVGuid)

                        ' An unknown view leaves the parent URL empty, and the fallback further
                        ' down then uses the request path.
                        If Not oPV Is Nothing Then
                            sListItemParentUrl = oPV.Url
                        End If
                    End If
                    bViewFound = True
                End If
            End If


            ' When the query was empty or matched none of the prefixes above, item details come
            ' from the decoded request path when there is no query, and otherwise from an item id
            ' read out of the query.
            If bViewFound = False Then

                If String.IsNullOrEmpty(sQueryString) Then
                    sListItemParentUrl = GetItemUrlByUrl(System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(osURL, True))))
                    nListItemId = GetListItemId("", System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(osURL, True))))
                    sListItemTitle = GetItemTitleByUrl(System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(osURL, True))))
                Else
                    nListItemId = GetListItemId(sQueryString, "")
                    ' An id of 0 or less leaves the URL and title empty, so the row falls back to
                    ' the request path and a "<Blank>" title.
                    If nListItemId > 0 Then
                        sListItemParentUrl = GetItemUrlById(sQueryString, nListItemId)
                        sListItemTitle = GetItemTitleById(sQueryString, nListItemId)
                    End If
                End If

            End If

            If String.IsNullOrEmpty(sQueryString) Then
                sVisitUrl = System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(osURL, True)))
            Else
                ' The visit URL is the decoded path joined to the decoded query with "?".
                sVisitUrl = System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(osURL, True))) & "?" & System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(sQueryString, True)))
            End If

            ' An AllItems.aspx request without a query records the page itself, minus its first
            ' character, as the item URL.
            If String.IsNullOrEmpty(sQueryString) And sVisitUrl.EndsWith("AllItems.aspx") Then
                sListItemParentUrl = Trim(sVisitUrl.Substring(1))
            End If

            ' For sorted views the raw, undecoded request path minus its first character becomes
            ' the item URL, replacing whatever was found above.
            If sQueryString.StartsWith("SortField=") Then
                sListItemParentUrl = Trim(osURL.Substring(1))
            End If

            If String.IsNullOrEmpty(sListItemParentUrl) Then
                sListItemParentUrl = Trim(osURL)
            End If

            sAction = GetActionName(sVisitUrl, sQueryString)

            If Not String.IsNullOrEmpty(Trim(sListItemParentUrl)) Then

                ' Example: "Lists/Tasks/Folder+A/" becomes "/Lists/Tasks/Folder A"; the "<Item
                ' deleted>" marker keeps its form without a leading slash.
                sListItemParentUrl = sListItemParentUrl.Replace("+", " ")
                If (Not sListItemParentUrl.StartsWith("/")) And (sListItemParentUrl <> "<Item deleted>") Then
                    sListItemParentUrl = "/" + sListItemParentUrl

                End If
                If sListItemParentUrl.EndsWith("/") Then
                    sListItemParentUrl = sListItemParentUrl.Remove(sListItemParentUrl.Length - 1)
                End If


                oRow.Item("Item URL") = Trim(sListItemParentUrl)
            End If

            ' An empty or all-space title is stored as "<Blank>", so every row gets an Item Title.
            If String.IsNullOrEmpty(Trim(sListItemTitle)) Then
                sListItemTitle = "<Blank>"
            End If

            If Not String.IsNullOrEmpty(Trim(sListItemTitle)) Then
                oRow.Item("Item Title") = Trim(sListItemTitle)
            End If


            ' Item ID is filled only for a positive id on an item that was not marked deleted.
            If nListItemId > 0 Then
                If sListItemParentUrl <> "<Item deleted>" Then
                    oRow.Item("Item ID") = nListItemId
                End If
            End If

            If sVisitUrl.EndsWith("/") Then
                sVisitUrl = sVisitUrl.Remove(sVisitUrl.Length - 1)
            End If

            oRow.Item("Item Visit URL") = sVisitUrl

            If Not String.IsNullOrEmpty(sAction) Then
                oRow.Item("Action") = sAction
            End If

            oRow.Item("Visited By") = CommonFunctions2.ConvertDbNullValue(sVisitedBy, False)

            ' Only the time goes through ToLocalTime; the date is used as passed in, and both are
            ' stored as text formatted under the current culture.
            oRow.Item("Visited Date") = dVisitDate.ToShortDateString
            oRow.Item("Visited Time") = dVisitTime.ToLocalTime.ToLongTimeString


            ' The row is saved through the adapter right away, so every matching visit costs one
            ' database update.
            _reportTable.Rows.Add(oRow)
            If Not oRow Is Nothing Then
                oRow = Nothing
            End If
            _reportAdapter.Update(_reportTable)
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListVisitsInfoIntoDb()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub
#End Region

#Region " Get LastDeleteditemsInformation "

    ''' <summary>
    ''' Acts only when the URL holds an owsfileref= parameter, in any case, and sDeletedBy is not
    ''' Nothing. Mid from position 12 skips the 11 characters of "owsfileref=", and if that
    ''' parameter repeats, the last one wins. Example:
    ''' "...&amp;owsfileref=%2fLists%2fTasks%2f5_.000" yields "/Lists/Tasks/5_.000", which passes
    ''' the root folder check for /Lists/Tasks.
    ''' </summary>
    Private Sub WriteDeletedItemsToDb(oSPWebApp As SPWebApplication, ByVal sDeletedBy As String, ByVal dDeletedDt As DateTime, ByVal sDeletedURL As String, ByVal dDeletedTm As DateTime)
        On Error GoTo ErrorHandler
        Dim sItemURL As String
        Dim oRow As DataRow = Nothing
        sItemURL = Nothing
        Dim oLogSPWeb As SPWeb = Nothing
        Dim splitItem() As String
        Dim iSearchResult As Integer
        Dim osURL As String
        Dim zone As SPUrlZone
        ' The zone is worked out from _siteUrl and picks which of the web application's response
        ' URIs becomes the prefix for the stored item URL.
        zone = CommonFunctions.FindUrlZone(_siteUrl)

        If (InStr(LCase(sDeletedURL), "owsfileref=") > 0 And Not (IsNothing(sDeletedBy)) = True) Then

            osURL = sDeletedURL

            splitItem = Split(osURL, "&", -1)
            For iSearchResult = 0 To UBound(splitItem)
                If (InStr(LCase(splitItem(iSearchResult)), "owsfileref=") > 0) Then
                    sDeletedURL = Mid(splitItem(iSearchResult), 12)
                End If
            Next

            sDeletedURL = SPEncode.UrlDecodeAsUrl(sDeletedURL)

            If (sDeletedURL & "/").StartsWith(_currentList.RootFolder.ServerRelativeUrl & "/") Then

                ' The leading slash is dropped so the relative path can be joined straight onto
                ' the response URI, which ends with a slash. The prefix is skipped when the path
                ' already starts with that URI, compared without regard to case.
                sItemURL = IIf(sDeletedURL.StartsWith("/"), Mid(sDeletedURL, 2), sDeletedURL)

                If Not oSPWebApp Is Nothing Then

                    If sItemURL.ToLower.StartsWith(oSPWebApp.GetResponseUri(zone).ToString.ToLower) Then
                        sDeletedURL = sItemURL
                    Else
                        sDeletedURL = oSPWebApp.GetResponseUri(zone).ToString + sItemURL

                    End If
                End If

                oRow = _reportTable.NewRow


                oRow.Item("Front-end Web Server") = Common.SharePointWebServerName
                oRow.Item("Item URL") = sDeletedURL
                oRow.Item("Deleted By") = sDeletedBy

                ' The date part of dDeletedDt and the local short time of dDeletedTm are joined as
                ' text and parsed back with CDate, so seconds are lost and parsing follows the
                ' current culture.
                oRow.Item("Deleted Date") = CDate(dDeletedDt.ToShortDateString & " " & dDeletedTm.ToLocalTime.ToShortTimeString)

                _reportTable.Rows.Add(oRow)
                If Not oRow Is Nothing Then
                    oRow = Nothing
                End If
                _reportAdapter.Update(_reportTable)


            End If
        End If


        If Not oLogSPWeb Is Nothing Then

            oLogSPWeb.Close()
            oLogSPWeb.Dispose()
            oLogSPWeb = Nothing

        End If

        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteLastDeleteditemsInformationIntoDb()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next
    End Sub
#End Region

#Region " Log File Processing Functions "

#Region " Logfiles Date Checking "
    ''' <summary>
    ''' Decides from the UTC date of the file's last write time. In days mode the file qualifies
    ''' when fewer than _reportDays whole days separate it from today's UTC date: with _reportDays 7
    ''' and today the 10th, a file from the 4th (6 days) qualifies and one from the 3rd (7 days)
    ''' does not. Otherwise the date must lie in Common.ReportStartDate to ReportEndDate, both ends
    ''' included. Any error is logged and gives False.
    ''' </summary>
    Private Function NeedsLogProcessing(ByVal sLogFilePath As String) As Boolean

        Dim bIsNeeded As Boolean = False
        Try
            If Common.ReportDaysOptionSelected Then

                ' _reportDays is refreshed from Common only when _isScheduledTask is off and the
                ' range has changed.
                If (Not _isScheduledTask) AndAlso (Common.IsReportDaysDateRangeChanged) Then
                    _reportDays = Common.ReportDays
                End If

                Dim datetimeNow As Date = DateTime.UtcNow()

                Dim utcNow As Date = datetimeNow.Date
                Dim lastUpdatedLog As Date
                lastUpdatedLog = Directory.GetLastWriteTimeUtc(sLogFilePath)
                If (utcNow.Subtract(lastUpdatedLog.Date).Days < _reportDays) Then
                    bIsNeeded = True
                End If
            Else

                If ((Directory.GetLastWriteTimeUtc(sLogFilePath).Date >= Common.ReportStartDate) And (Directory.GetLastWriteTimeUtc(sLogFilePath).Date <= Common.ReportEndDate)) Then
                    bIsNeeded = True
                End If

            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "NeedToProcessLogFile()", CStr(Err.Number) & vbTab & Err.Description)
        End Try
        Return bIsNeeded
    End Function
#End Region

#Region " Read Files and seperate entries with Headers Variable"
    ''' <summary>
    ''' Returns True only when the file holds at least two different "#Fields:" header lines. Two
    ''' identical headers reduce to one unique value and give False, and so do an empty file and a
    ''' file with no header.
    ''' </summary>
    Private Function NeedsLogSplit(sLfPath As String, oSPWebApplication As SPWebApplication) As Boolean

        Dim sLfStrings() As String = {}
        Dim sLfHeaderVariables As String()
        Dim sPreFilteredHeaders() As String = {}
        Dim bRetValue As Boolean = False

        Try
            ' FileShare.ReadWrite lets the file be read while another process still has it open
            ' for writing.
            Dim oLfStream As New FileStream(sLfPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Dim oLfReader As New StreamReader(oLfStream)
            Dim iIndex As Integer

            iIndex = 1

            While (Not oLfReader.EndOfStream)
                Array.Resize(Of String)(sLfStrings, iIndex)
                sLfStrings(iIndex - 1) = oLfReader.ReadLine()
                iIndex = iIndex + 1
            End While


            oLfReader.Close()

            oLfStream.Close()

            oLfReader = Nothing
            oLfStream = Nothing

            If Not sLfStrings Is Nothing And sLfStrings.Length > 0 Then
                sLfHeaderVariables = Array.FindAll(Of String)(sLfStrings, AddressOf IsFieldsHeaderLine)

                If sLfHeaderVariables.Length > 1 Then
                    ' CollectUniqueHeaders sorts sLfHeaderVariables in place before removing
                    ' duplicates, and its result comes back through sPreFilteredHeaders.
                    CollectUniqueHeaders(sLfHeaderVariables, sPreFilteredHeaders)
                    If sPreFilteredHeaders.Length > 1 Then
                        bRetValue = True
                    Else
                        bRetValue = False
                    End If
                ElseIf sLfHeaderVariables.Length = 1 Then
                    bRetValue = False

                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "NeedToSplitLogFiles()", CStr(Err.Number) & vbTab & Err.Description)
        Finally
            sLfStrings = Nothing
            sLfHeaderVariables = Nothing
            sPreFilteredHeaders = Nothing
        End Try

        Return bRetValue
    End Function
#End Region

#Region " Processing Log File entries "
    Private Sub ProcessLogFile(ByVal sLFPath As String, oSPWebApp As SPWebApplication)

        Dim sLogFileName As String = ""
        Dim bIsOneOftheFilesSplitted As Boolean = False
        Try
            ' The name shown in the status is the text after the last backslash of the path, or
            ' the whole path when there is none.
            sLogFileName = Mid(sLFPath, InStrRev(sLFPath, "\") + 1)
            StatusUpdater.MarqueeStyle = True
            StatusUpdater.OnProcessStatusUpdate("Processing entries in the file " & sLogFileName)

            ReadAndSplitLogEntries(sLFPath, oSPWebApp)

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessLogFileEntries()", CStr(Err.Number) & vbTab & Err.Description)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Reads the whole file, then walks it line by line. Each line starting with #Fields, with or
    ''' without the colon that IsFieldsHeaderLine requires, starts a new segment after writing out
    ''' the previous one. Non-# lines after a header join the current segment, while lines before
    ''' the first header and other # lines are dropped. Example: "#Software", "#Fields: a", "1",
    ''' "#Fields: b", "2" writes {"#Fields: a","1"} when the second header is reached and {"#Fields:
    ''' b","2"} at the last line.
    ''' </summary>
    Private Sub ReadAndSplitLogEntries(ByVal sLogFilePath As String, ByVal oSPWebApp As Microsoft.SharePoint.Administration.SPWebApplication)

        Dim extractedFileLength As Long = 0
        Dim iOutLogFileOrder As Integer = 0

        Dim iTempVal As Integer = 0

        Dim sOutLogFileName As String = "logfile"
        Dim sParentFolder As String = System.IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")

        Dim sLfStrings() As String = {}
        Dim sSplittedFileEntries() As String = {}
        Dim bHeaderFound As Boolean = False
        Dim bIsFileHasEntries As Boolean = False
        Dim headerName As String = ""
        On Error GoTo ErrorHandler

        Dim oLfStream As New FileStream(sLogFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Dim oLfReader As New StreamReader(oLfStream)
        If oLfReader Is Nothing Then
            Exit Sub
        End If
        Dim iIndex As Integer

        iIndex = 1

        While (Not oLfReader.EndOfStream)

            Array.Resize(Of String)(sLfStrings, iIndex)
            sLfStrings(iIndex - 1) = oLfReader.ReadLine()
            iIndex = iIndex + 1
        End While

        oLfReader.Close()
        oLfStream.Close()
        oLfReader = Nothing
        oLfStream = Nothing

        If Not sLfStrings Is Nothing And sLfStrings.Length > 0 Then
            bIsFileHasEntries = True
        End If

        If bIsFileHasEntries Then
            If Not System.IO.Directory.Exists(sParentFolder) Then
                System.IO.Directory.CreateDirectory(sParentFolder)
            End If
            ' The source file's name without its extension becomes the prefix for every segment
            ' file, so segments of one log are numbered together.
            Dim sSubLogFileName As String = Path.GetFileNameWithoutExtension(sLogFilePath).Trim()

            Dim counter As Long = 0
            Dim extractedSubFileLength As Long = 0

            extractedFileLength = sLfStrings.Length

            For Each line As String In sLfStrings
                counter = counter + 1
                If line.StartsWith("#Fields") Then

                    If bHeaderFound Then
                        CopyLogFilesToSettings("", sSplittedFileEntries, True, sSubLogFileName)
                        Array.Clear(sSplittedFileEntries, 0, sSplittedFileEntries.Length - 1)
                        ' Resetting the length makes the next Resize cut the array back to one
                        ' slot, so the new segment starts with only its header line.
                        extractedSubFileLength = 0
                    End If

                    extractedSubFileLength = extractedSubFileLength + 1
                    bHeaderFound = True
                    Array.Resize(Of String)(sSplittedFileEntries, extractedSubFileLength)
                    sSplittedFileEntries(extractedSubFileLength - 1) = line
                ElseIf bHeaderFound Then
                    If Not line.StartsWith("#") Then
                        extractedSubFileLength = extractedSubFileLength + 1
                        Array.Resize(Of String)(sSplittedFileEntries, extractedSubFileLength)
                        sSplittedFileEntries(extractedSubFileLength - 1) = line
                    End If
                    ' The last segment is written when the loop reaches the file's final line in
                    ' this branch, so it is written only if that final line is not itself a
                    ' #Fields header.
                    If (extractedFileLength = counter) Then
                        CopyLogFilesToSettings("", sSplittedFileEntries, True, sSubLogFileName)
                    End If
                End If

            Next
        End If
        sSplittedFileEntries = Nothing
        sLfStrings = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ReadFileAndSeparateEntriesWRtoHeaders()", Err.Description)
        Resume Next

    End Sub


    ''' <summary>
    ''' Used as the Array.FindAll predicate in NeedsLogSplit; the bare "#Fields:" tag also counts,
    ''' since it is eight characters long.
    ''' </summary>
    Private Shared Function IsFieldsHeaderLine(ByVal s As String) As Boolean
        If s.Length > 7 AndAlso s.StartsWith("#Fields:") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Looks for the first free name of the form prefix_fileN.log in the IISLogFiles folder under
    ''' Common.CommonAppDataPath, starting at N = 1, and either writes sStringArray there or copies
    ''' the file named by filename. Existing files are never overwritten: with ex1_file1.log and
    ''' ex1_file2.log present, the next write goes to ex1_file3.log, and numbering continues across
    ''' calls.
    ''' </summary>
    Private Sub CopyLogFilesToSettings(ByVal filename As String, Optional ByVal sStringArray() As String = Nothing, Optional ByVal bIsArray As Boolean = False, Optional ByVal sFPrefix As String = "")
        Dim pelmeDorSettingsFolderLocation As String = System.IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")
        Dim ifilename As Integer = 0
        Dim sfilename As String = ""
        On Error GoTo ErrorHandler
        While 1
            sfilename = System.IO.Path.Combine(pelmeDorSettingsFolderLocation, sFPrefix & "_file" & CStr(ifilename + 1) & ".log")

            If System.IO.File.Exists(sfilename) Then
                ifilename += 1
            Else
                If bIsArray = True Then
                    System.IO.File.WriteAllLines(sfilename, sStringArray)
                Else
                    System.IO.File.Copy(filename, sfilename)
                End If
                Exit Sub
            End If
        End While
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CopyLogFilesIntoPELMEDORSettingsDirectory()", Err.Description)
        Resume Next
    End Sub

#Region " Filtering Repeating Header Values "

    ''' <summary>
    ''' Sorts sHeaderVariables in place, then keeps one copy of each value. Example:
    ''' {"B","A","B"} gives {"A","B"}. Empty input leaves sHeadersOut unchanged.
    ''' </summary>
    Private Sub CollectUniqueHeaders(sHeaderVariables() As String, ByRef sHeadersOut() As String)

        Dim iIndex As Integer = 0
        Dim iHeader As Integer

        Try

            ' Sorting puts equal headers next to each other, so comparing each value with the one
            ' before it is enough to drop repeats.
            Array.Sort(sHeaderVariables)

            For iHeader = 0 To sHeaderVariables.Length - 1

                If iHeader = 0 Then
                    Array.Resize(Of String)(sHeadersOut, iIndex + 1)
                    sHeadersOut(0) = sHeaderVariables(0)
                    iIndex += 1
                Else
                    If Not sHeaderVariables(iHeader - 1) = sHeaderVariables(iHeader) Then
                        Array.Resize(Of String)(sHeadersOut, iIndex + 1)
                        sHeadersOut(iIndex) = sHeaderVariables(iHeader)
                        iIndex += 1
                    End If

                End If
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetUniqueHeaderArrayElements()", ex.Message)

        End Try
    End Sub
#End Region

#End Region

#End Region

End Class
