' Builds a list-visit report for SharePoint. It works out a reporting date window with change
' tokens and a change query for a web or list, checks lists against a set of template names, and
' turns each usage-log entry read through _logReader into one database row. RunReport3 is the
' entry point: in scope mode 3 it fills three Hashtable caches only for the length of
' GetListLastDeletedItemsInformation2, and otherwise it enumerates the lists of _web; both paths
' end in RefreshVisitCounts. WriteListVisitInfo needs _logReader, _web, _list, _reportTable and
' _reportAdapter to be set before it is called. It resolves each visit's item through
' ResolveFolderFromQuery, view lookup or item lookup, and labels the visit with GetActionName.
' GetFolderByUrl opens a site and a web, and ResolveFolderFromQuery disposes them once it has read
' the folder.
Imports Pelvera.Office.Application.Logging
Imports System.Data.Common
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application
Imports Microsoft.SharePoint
Imports CommonFunctions = Pelvera.PELMEDOR.CommonFunctions
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Threading

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter
#Region "Variables"
    ''' <summary>
    ''' Compared with "Custom Date", "Today", "Yesterday", "This Week", "Last Week", "Custom" and
    ''' "Last N Days" in BuildChangeQuery2. "Custom Date" takes its own branch, which uses
    ''' ReportStartDate and ReportEndDate instead of the two custom fields below.
    ''' </summary>
    Private _timeRangeOption As String
    ''' <summary>
    ''' Read only by the "Custom" option, which uses it as the change-token start with no time
    ''' adjustment.
    ''' </summary>
    Private _customStartDate As DateTime
    Private _customEndDate As DateTime
    ''' <summary>
    ''' Typed as Object, so URIStem, URIQuery, UserName and DateTime are resolved by late binding
    ''' when WriteListVisitInfo reads them.
    ''' </summary>
    Private _logReader As Object
    ''' <summary>
    ''' Holds the datToken value returned by the last-run lookup each time BuildChangeQuery2 runs.
    ''' </summary>
    Public LastRunTime As DateTime
    ''' <summary>
    ''' Together with the two caches below, this holds a new Hashtable only while RunReport3 calls
    ''' GetListLastDeletedItemsInformation2 in scope mode 3. It is Nothing at all other times.
    ''' </summary>
    Private _titleByUrlCache As Hashtable
    Private _folderCache As Hashtable
    Private _urlCache As Hashtable
#End Region

#Region "Private functions"
    ''' <summary>
    ''' Get start and end tokens for the list.
    ''' </summary>
    ''' <param name="scObject">Object for which to get change tokens.</param>
    ''' <param name="level">Used to specify change token level (Web, list).</param>
    ''' <param name="tokenStart">Get start change token if present else empty.</param>
    ''' <param name="tokenEnd">Get end change token if present else empty.</param>
    ''' <param name="changeQuery">Change query which uses the change tokens.</param>
    ''' <param name="spList">SPList object for List level change token retrieval.</param>
    ''' <returns>True if there are no errors in generating change token.</returns>
    Private Function BuildChangeQuery2(ByVal scObject As SPWeb, ByVal level As ChangeKind, _
        ByRef tokenStart As SPChangeToken, ByRef tokenEnd As SPChangeToken, _
        ByRef changeQuery As SPChangeQuery, Optional ByVal spList As SPList = Nothing) As Boolean

        ' Works out the report start and end and builds change tokens and a change query for the
        ' web or list. It returns False when the change log has no first date, and then the
        ' ByRef outputs are left as passed. A failing date range step is logged and work goes on;
        ' any other failing step is logged and returns False. It
        ' also sets LastRunTime, ComputedStartDate, ReportStartDate and ReportEndDate.
        Dim datEndDate, datStartDate, datStartTokenDate, datJobStartDate As DateTime
        ' datToken supplies only its time of day to the computed start dates. datJobStartDate
        ' supplies the whole-day count since the job ran.
        Dim datToken As DateTime
        Dim IsValidTokenDate As Boolean
        Dim intDaysSinceRun As Integer
        Dim datFirstChangeDate As DateTime
        Try
            IsValidTokenDate = False
            '' Get the last run time of Change log for the current report
            Pelvera.PELMEDOR.Data.GetLastRunTimeOfChangeLogJob(scObject.Url, datToken, IsValidTokenDate, True, datJobStartDate)
            LastRunTime = datToken
            intDaysSinceRun = 0
            ' TimeSpan.Days counts whole days only. A job start 3 days and 5 hours ago gives 3, so
            ' the start becomes today's midnight minus 3 days, and the next step adds datToken's
            ' time of day (for example 14:30 three days ago).
            Dim datTimeDifference As TimeSpan = Now.Subtract(datJobStartDate)
            intDaysSinceRun = datTimeDifference.Days
            datStartDate = Now.Date.AddDays(-intDaysSinceRun)
            ''' Add Time of the day from the Last Change Retrieval DateTime Object to the Date in the Report date
            datStartDate = datStartDate.Add(datToken.TimeOfDay)
            ComputedStartDate = datStartDate
            ' For "List Activity" the first change date comes from spList, so callers of that
            ' report must pass a list.
            If GReportName = "List Activity" Then
                datFirstChangeDate = CommonFunctions.GetFirstDateOfChangeLog(spList)
            Else
                datFirstChangeDate = CommonFunctions.GetFirstDateOfChangeLog(scObject)
            End If
            ' Date.MinValue stands for a change log with no first date.
            If datFirstChangeDate = Date.MinValue Then
                Return False
            End If
            If _timeRangeOption <> "Custom Date" Then
                Try

                    ' _reportDays is refreshed from ReportDays only when the range is not locked
                    ' and the days setting has changed.
                    If Not _daysRangeLocked Then
                        If IsReportDaysDateRangeChanged Then
                            _reportDays = ReportDays
                        End If
                    End If
                    ' With a valid token date the chosen option is ignored, and the window runs
                    ' from the web's creation to now.
                    If IsValidTokenDate Then
                        datStartTokenDate = scObject.Created
                        datEndDate = Now
                    Else
                        ' Covers the whole of today: midnight to 23:59:59.
                        If _timeRangeOption = "Today" Then
                            datStartTokenDate = Date.Now.Date
                            datEndDate = datStartTokenDate.AddDays(1).AddSeconds(-1)

                            ' When the change log began today, the start moves forward to its
                            ' first change so the token does not precede the log.
                            If datFirstChangeDate.Date = datStartTokenDate Then
                                datStartTokenDate = datFirstChangeDate
                            End If
                        ElseIf _timeRangeOption = "Yesterday" Then
                            datStartTokenDate = Date.Now.Date.AddDays(-1)
                            datEndDate = datStartTokenDate.AddDays(1).AddSeconds(-1)

                            ' A log that began after yesterday is only written to the error log;
                            ' the start stays at yesterday's midnight.
                            If datFirstChangeDate.Date > datStartTokenDate Then
                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                 "GetStartAndEndTokens()", "Job not started at given date")
                            ElseIf datFirstChangeDate.Date = datStartTokenDate Then
                                datStartTokenDate = datFirstChangeDate
                            End If
                        ElseIf _timeRangeOption = "This Week" Then
                            datStartTokenDate = Now.Date
                            ' Steps back one day at a time to the current culture's first day of
                            ' the week, at most six steps. With Sunday first, a Thursday steps
                            ' back four days.
                            While datStartTokenDate.DayOfWeek <> Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                datStartTokenDate = datStartTokenDate.AddDays(-1)
                            End While

                            datEndDate = DateTime.Now
                            ' Only logs when the first change falls after both the week start and
                            ' today. A first change later this week, up to today, becomes the
                            ' start.
                            If datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date > datEndDate.Date Then
                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                "GetStartAndEndTokens()", "Job not started at given date")
                            ElseIf datFirstChangeDate.Date = datStartTokenDate Then
                                datStartTokenDate = datFirstChangeDate
                            ElseIf datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date <= datEndDate.Date Then
                                datStartTokenDate = datFirstChangeDate
                            End If

                        ElseIf _timeRangeOption = "Last Week" Then
                            datStartTokenDate = Now.Date
                            While datStartTokenDate.DayOfWeek <> Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                datStartTokenDate = datStartTokenDate.AddDays(-1)
                            End While

                            ' Last week runs from the first day of the previous week at midnight
                            ' to the last second before this week's first day. With Sunday first,
                            ' that is the previous Sunday 00:00 to Saturday 23:59:59.
                            datStartTokenDate = datStartTokenDate.AddDays(-7)
                            datEndDate = datStartTokenDate.AddDays(7)
                            datEndDate = datEndDate.AddSeconds(-1)

                            If datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date > datEndDate.Date Then
                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                "GetStartAndEndTokens()", "Job not started at given date")
                            ElseIf datFirstChangeDate.Date = datStartTokenDate Then
                                datStartTokenDate = datFirstChangeDate
                            ElseIf datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date < datEndDate.Date Then
                                datStartTokenDate = datFirstChangeDate
                            End If

                        ElseIf _timeRangeOption = "Custom" Then
                            datStartTokenDate = _customStartDate
                            datEndDate = _customEndDate

                            If datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date > datEndDate.Date Then
                                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                "GetStartAndEndTokens()", "Job not started at given date")
                            ElseIf datFirstChangeDate.Date = datStartTokenDate Then
                                datStartTokenDate = datFirstChangeDate
                            ElseIf datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date < datEndDate.Date Then
                                datStartTokenDate = datFirstChangeDate
                            End If

                        ElseIf _timeRangeOption = "Last N Days" Then

                            ' When N is more days than have passed since the job started, the
                            ' window starts at the job-derived start date. For example, N = 30 and
                            ' 3 days since the run gives three days ago plus the token time; N = 7
                            ' and 30 days since the run gives seven days ago plus the token time.
                            If _reportDays > intDaysSinceRun Then
                                datStartTokenDate = datStartDate
                            Else
                                datStartTokenDate = Now.Date.AddDays(-_reportDays)
                                ''' Add Time of the day from the Last Change Retrieval DateTime Object to the Date in the Report date
                                datStartTokenDate = datStartTokenDate.Add(datToken.TimeOfDay)
                            End If
                            datEndDate = Now
                            ' A first change on or after the computed start replaces the start,
                            ' because the change log cannot hold earlier changes.
                            If datFirstChangeDate.Date = datStartTokenDate Or datFirstChangeDate.Date > datStartTokenDate Then
                                datStartTokenDate = datFirstChangeDate
                            End If

                        End If
                        ' The start is never earlier than the web's creation time.
                        If datStartTokenDate < scObject.Created Then
                            datStartTokenDate = scObject.Created
                        End If

                    End If
                    ' These report properties are set even when the option matched no branch, so
                    ' they always reflect the dates this block ended with.
                    ReportStartDate = datStartTokenDate
                    ReportEndDate = datEndDate
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                               "GetStartAndEndTokens()-1", Err.Number & vbTab & Err.Description & vbTab & scObject.Url)
                End Try
            Else

                Try
                    ' For "Custom Date" with a valid token date, the start is the job's start
                    ' date-time, and web creation does not clamp it.
                    If IsValidTokenDate Then
                        datStartTokenDate = datJobStartDate
                    Else
                        Dim datFirstChangeDateByReport, datCurrentDateByFF As DateTime
                        ' Both locals are today, so the expression below reduces to the job start
                        ' date at midnight. The token's time is added only when ReportStartDate
                        ' equals that exact day.
                        datCurrentDateByFF = Now.Date
                        datFirstChangeDateByReport = Now.Date
                        If datCurrentDateByFF.AddDays(0 - datFirstChangeDateByReport.Subtract(datJobStartDate.Date).Days) = ReportStartDate Then
                            ' The custom start is never earlier than the job-derived datStartDate.
                            If ReportStartDate < datStartDate Then
                                datStartTokenDate = datStartDate
                            Else
                                datStartTokenDate = ReportStartDate.Add(datToken.TimeOfDay)
                            End If
                        Else
                            If ReportStartDate < datStartDate Then
                                datStartTokenDate = datStartDate
                            Else
                                datStartTokenDate = ReportStartDate
                            End If
                        End If

                        If datStartTokenDate < scObject.Created Then
                            datStartTokenDate = scObject.Created
                        End If
                    End If


                    ' The end always widens to 23:59:59 on ReportEndDate's day, so a custom range
                    ' ending on day D includes all of D.
                    datEndDate = ReportEndDate
                    datEndDate = New DateTime(datEndDate.Year, datEndDate.Month, datEndDate.Day, 23, 59, 59, DateTimeKind.Local)
                    If datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date > datEndDate.Date Then
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                        "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf datFirstChangeDate.Date = datStartTokenDate Then
                        datStartTokenDate = datFirstChangeDate
                    ElseIf datFirstChangeDate.Date > datStartTokenDate And datFirstChangeDate.Date < datEndDate.Date Then
                        datStartTokenDate = datFirstChangeDate
                    End If

                    ' Clears the days-option flag once a custom date range has been applied.
                    ReportDaysOptionSelected = False

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                               "GetStartAndEndTokens()-2", Err.Number & vbTab & Err.Description & vbTab & scObject.Url)
                End Try
            End If
            ' Scope mode 3 always builds list tokens from _list, whatever level and spList say.
            If _scopeMode = 3 Then
                tokenStart = New SPChangeToken(SPChangeCollection.CollectionScope.List, _list.ID, datStartTokenDate)
                tokenStart = New SPChangeToken(SPChangeCollection.CollectionScope.List, _list.ID, datStartTokenDate)

                tokenEnd = New SPChangeToken(SPChangeCollection.CollectionScope.List, _list.ID, datEndDate)
            Else
                ' List level needs a non-Nothing spList, or the ID read fails and the outer
                ' handler returns False.
                If level = ChangeKind.List Then
                    tokenStart = New SPChangeToken(SPChangeCollection.CollectionScope.List, spList.ID, datStartTokenDate)
                    tokenEnd = New SPChangeToken(SPChangeCollection.CollectionScope.List, spList.ID, datEndDate)
                Else
                    tokenStart = New SPChangeToken(SPChangeCollection.CollectionScope.Web, scObject.ID, datStartTokenDate)
                    tokenEnd = New SPChangeToken(SPChangeCollection.CollectionScope.Web, scObject.ID, datEndDate)
                End If
            End If
            If level = ChangeKind.List Then
                ' SPChangeQuery(False, True) turns on every change type but no object types, so
                ' each object type wanted at list level is switched on below.
                changeQuery = New SPChangeQuery(False, True)
                changeQuery.List = True
                changeQuery.Item = True
                changeQuery.Field = True
                changeQuery.ContentType = True
                changeQuery.Alert = True
                changeQuery.File = True
                changeQuery.Folder = True
                changeQuery.Group = True
                changeQuery.User = True
                changeQuery.View = True
                changeQuery.ChangeTokenStart = tokenStart
                changeQuery.ChangeTokenEnd = tokenEnd
            Else
                ' Turns on neither object types nor change types; only item changes of the one
                ' kind picked by level are returned. Any other level leaves no change type set.
                changeQuery = New SPChangeQuery(False, False)
                changeQuery.ChangeTokenStart = tokenStart
                changeQuery.ChangeTokenEnd = tokenEnd
                changeQuery.Item = True
                If level = ChangeKind.None Then
                    changeQuery.Add = True
                ElseIf level = ChangeKind.ListItemUpdate Then
                    changeQuery.Update = True
                ElseIf level = ChangeKind.ListItemDelete Then
                    changeQuery.Delete = True
                End If
            End If

        Catch ex As Exception
            ' An outer failure is logged and returns False. Tokens and the query may already be
            ' partly assigned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                       "GetStartAndEndTokens()", Err.Number & vbTab & Err.Description & vbTab & scObject.Url)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the list's base template equals the type of any web template whose Name is
    ''' one of the '|'-separated entries in _listTemplateNames.
    ''' </summary>
    Private Function MatchesListTemplate(ByVal PspWeb As SPWeb, ByVal PspList As SPList) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim SPLTemplate As SPListTemplate
            Dim SPLTC As SPListTemplateCollection
            Dim SPLTempType As String = ""

            SPLTC = PspWeb.ListTemplates
            Dim strSelectedListTemplateNames() As String
            ' With no '|', New String(1) makes two slots and only the first holds the single name.
            If _listTemplateNames.Contains("|") Then
                strSelectedListTemplateNames = _listTemplateNames.Split("|"c)
            Else
                strSelectedListTemplateNames = New String(1) {}
                strSelectedListTemplateNames(0) = _listTemplateNames
            End If
            For Each SPLTemplate In SPLTC
                For intListCnt = 0 To strSelectedListTemplateNames.Length - 1
                    If SPLTemplate.Name = strSelectedListTemplateNames(intListCnt) Then
                        SPLTempType = SPLTemplate.Type
                        ' The first matching template returns True at once; all later templates
                        ' are skipped.
                        If PspList.BaseTemplate = SPLTempType Then
                            bResult = True
                            Return bResult
                        End If
                    End If
                Next
            Next
        Catch SPLTempType_Exp As Exception
            ' A failure is logged, and the result stays False unless a match was found before it.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                   "CheckListTemplate()", SPLTempType_Exp.Message & vbTab & PspWeb.Url)
        End Try
        Return bResult
    End Function
    Public Sub RunReport3()
        ' Any failing statement is skipped and the next one runs, so RefreshVisitCounts still runs
        ' after a failed step.
        On Error Resume Next
        UpdateStatus("Working on '" & _siteUrl & "'", 0)
        If _scopeMode = 3 Then
            Dim strConfigurationFilePath As String
            ' Scope mode 3 runs only when this XML settings file exists under CommonAppDataPath;
            ' otherwise the method does nothing beyond the status update.
            strConfigurationFilePath = Path.Combine(Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
            If System.IO.File.Exists(strConfigurationFilePath) = True Then
                ' The caches are created just before the deleted-items pass and released straight
                ' after it, so they never carry entries between runs.
                _titleByUrlCache = New Hashtable
                _folderCache = New Hashtable
                _urlCache = New Hashtable
                GetListLastDeletedItemsInformation2()
                _titleByUrlCache = Nothing
                _folderCache = Nothing
                _urlCache = Nothing
                RefreshVisitCounts()
            End If
        Else
            ' Every scope mode other than 3 enumerates the lists of _web and then refreshes visit
            ' counts.
            Dim objSPListCollection As SPListCollection
            objSPListCollection = _web.Lists
            Call EnumerateLists2(_web, objSPListCollection, Nothing, Nothing)
            objSPListCollection = Nothing
            RefreshVisitCounts()
        End If
    End Sub

    Public Sub WriteListVisitInfo(ByVal sPSites As SPWebApplication, ByVal spsite1 As Object, ByVal sPWeb As Object)
        Dim drPopulateListVisitsData As DataRow
        Dim strItemVisitURL, strItemURL, strItemName As String
        Dim intItemID As Integer
        Dim objUri, objUriQuery As String
        Dim strAction As String
        Dim bResult As Boolean
        Dim datVisitedDate As DateTime
        ' The handler logs and resumes at the next statement, so a failing step leaves its column
        ' empty while the row is still added and saved.
        On Error GoTo ErrorHandler
        If HasCustomErrorOccured() = True Then Exit Sub
        drPopulateListVisitsData = _reportTable.NewRow
        objUri = ""
        objUriQuery = ""
        strItemVisitURL = ""
        ' A missing stem or query becomes an empty string, so the later string tests never see
        ' Nothing.
        If _logReader.URIStem IsNot Nothing Then
            objUri = _logReader.URIStem.ToString()
        End If
        If _logReader.URIQuery IsNot Nothing Then
            objUriQuery = _logReader.URIQuery.ToString()
        End If

        ''' Add the information to the data table and update in the DB
        drPopulateListVisitsData("Web URL") = _web.Url
        drPopulateListVisitsData("Web Title") = _web.Title
        drPopulateListVisitsData("List Name") = _list.Title
        drPopulateListVisitsData("Front-end Web Server") = SharePointWebServerName

        strItemName = ""
        strItemURL = ""
        Dim bItemNameFound As Boolean
        bItemNameFound = False
        If Not String.IsNullOrEmpty(objUriQuery) Then
            ' A query that starts with RootFolder names a folder; its name, URL and item ID come
            ' from ResolveFolderFromQuery.
            If objUriQuery.StartsWith("RootFolder=") Then
                ResolveFolderFromQuery(objUriQuery, strItemURL, strItemName, intItemID)
                bItemNameFound = True
            ElseIf objUriQuery.StartsWith("View=") Or objUriQuery.StartsWith("FolderCTID=") Then
                If objUriQuery.Contains("RootFolder=") Then
                    ResolveFolderFromQuery(objUriQuery, strItemURL, strItemName, intItemID)
                Else

                    Dim bStrSubString As String = ""

                    Dim strViewQuery As String = objUriQuery
                    ' A FolderCTID query with a View parameter is cut so that it starts at
                    ' "View=".
                    If strViewQuery.StartsWith("FolderCTID=") And strViewQuery.Contains("&View=") Then
                        strViewQuery = strViewQuery.Substring(strViewQuery.IndexOf("&View=") + 1)
                    End If
                    If strViewQuery.Contains("&") Then
                        bStrSubString = strViewQuery.Substring(0, strViewQuery.IndexOf("&"))
                    Else
                        bStrSubString = strViewQuery
                    End If
                    ' Drops the 5-character "View=" prefix, then replaces the lowercase encodings
                    ' of braces and hyphen. For example, "View=%7bAB%2dCD%7d&x" becomes "AB-CD"
                    ' before it is parsed as a Guid.
                    bStrSubString = bStrSubString.Substring(5)
                    bStrSubString = bStrSubString.Replace("%7b", "")
                    bStrSubString = bStrSubString.Replace("%7d", "")
                    bStrSubString = bStrSubString.Replace("%2d", "-")
                    Dim bGuid As New Guid(bStrSubString)
                    Dim spView As SPView
                    ' The view's URL becomes the item URL; the item name is left blank.
                    spView = _list.Views(bGuid)
                    If Not spView Is Nothing Then
                        strItemURL = spView.Url
                    End If

                End If
                bItemNameFound = True
            End If
        End If
        If Not bItemNameFound = True Then
            ' With no query, the item's URL, ID and title are all derived from the decoded stem.
            ' With a query, the ID comes from the query, and the URL and title are looked up only
            ' for a positive ID.
            If String.IsNullOrEmpty(objUriQuery) Then

                strItemURL = GetListItemUrlFromUrl(System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(objUri, True))))
                intItemID = GetListItemId("", System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(objUri, True))))
                strItemName = GetListItemTitleFromUrl(System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(objUri, True))))
            Else
                intItemID = GetListItemId(objUriQuery, "")
                If intItemID > 0 Then
                    strItemURL = GetListItemUrlById(objUriQuery, intItemID)
                    strItemName = GetListItemTitleById(objUriQuery, intItemID)
                End If
            End If
        End If
        ' The visit URL is the decoded stem, plus "?" and the decoded query when one exists.
        If String.IsNullOrEmpty(objUriQuery) Then
            strItemVisitURL = System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(objUri, True)))
        Else
            strItemVisitURL = System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(objUri, True))) & "?" & System.Web.HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(objUriQuery, True)))
        End If
        ' A plain AllItems.aspx visit uses the visit URL without its first character as the item
        ' URL.
        If String.IsNullOrEmpty(objUriQuery) And strItemVisitURL.EndsWith("AllItems.aspx") Then
            strItemURL = Trim(strItemVisitURL.Substring(1))
        End If

        ' Sorting visits always take the stem, without its first character, as the item URL,
        ' overriding any earlier result.
        If objUriQuery.StartsWith("SortField=") Then
            strItemURL = Trim(objUri.Substring(1))
        End If

        ' When no item URL was resolved, the raw stem is the fallback.
        If String.IsNullOrEmpty(strItemURL) Then
            strItemURL = Trim(objUri)
        End If

        ' The action is chosen from the decoded visit URL and the raw query.
        strAction = GetActionName(strItemVisitURL, objUriQuery)

        If Not String.IsNullOrEmpty(Trim(strItemURL)) Then
            ' Normalizes the URL: '+' becomes a space, a leading '/' is added except for the
            ' "<Item deleted>" marker, and one trailing '/' is removed. "Docs/Folder/" is stored
            ' as "/Docs/Folder".
            strItemURL = strItemURL.Replace("+", " ")
            If Not strItemURL.StartsWith("/") And strItemURL <> "<Item deleted>" Then
                strItemURL = "/" & strItemURL
            End If
            If strItemURL.EndsWith("/") Then
                strItemURL = strItemURL.Remove(strItemURL.Length - 1)
            End If
            drPopulateListVisitsData("Item URL") = Trim(strItemURL)
        End If

        ' A blank name becomes "<Blank>", so the Item Name column below is always filled.
        If String.IsNullOrEmpty(Trim(strItemName)) Then
            strItemName = "<Blank>"
        End If

        If Not String.IsNullOrEmpty(Trim(strItemName)) Then
            drPopulateListVisitsData("Item Name") = Trim(strItemName)
        End If

        ' Item ID is stored only for a positive ID on an item that is not marked deleted.
        If intItemID > 0 Then
            If strItemURL <> "<Item deleted>" Then
                drPopulateListVisitsData("Item ID") = intItemID
            End If
        End If

        If strItemVisitURL.EndsWith("/") Then
            strItemVisitURL = strItemVisitURL.Remove(strItemVisitURL.Length - 1)
        End If

        drPopulateListVisitsData("Item Visit URL") = strItemVisitURL

        If Not String.IsNullOrEmpty(strAction) Then
            drPopulateListVisitsData("Action") = strAction
        End If


        drPopulateListVisitsData("Visited By") = _
            CommonFunctions2.ReplaceDbNullValue(_logReader.UserName, False)
        ' The log time is converted to local time before it is split into date and time strings.
        datVisitedDate = _
            CDate(CommonFunctions2.ReplaceDbNullValue(_logReader.DateTime.ToLocalTime(), False))


        drPopulateListVisitsData("Visited Date") = datVisitedDate.ToShortDateString()
        drPopulateListVisitsData("Visited Time") = datVisitedDate.ToLongTimeString()

        ' Each visit is saved at once: the row is added, the adapter writes it, and the table is
        ' cleared, so the table holds at most one row between calls.
        _reportTable.Rows.Add(drPopulateListVisitsData)
        If drPopulateListVisitsData IsNot Nothing Then
            drPopulateListVisitsData = Nothing
        End If
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
        ' bResult is set False and then tested, so the status line is refreshed for every row
        ' written.
        bResult = False
        If bResult = False Then
            UpdateStatus("Retrieving List Visits details...", 0)
            bResult = True
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
             "WriteListVisitsInfoIntoDb()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Checks are made in order and the first match wins. A query always outranks the page name:
    ''' "SortField=Title" on EditForm.aspx gives "Sort item fields". An empty query gives "View
    ''' item" on any page. Any other query on an unknown page gives "View items".
    ''' </summary>
    Public Function GetActionName(ByVal strItemVisitURL As String, ByVal strUriQueryValue As String) As String
        Dim strActionDescription As String = ""
        If strUriQueryValue = "" Then
            strActionDescription = "View item"
        ElseIf strUriQueryValue.StartsWith("SortField=") Then
            strActionDescription = "Sort item fields"
        ElseIf strUriQueryValue.StartsWith("Mode=") Then
            strActionDescription = "Upload item"
        ElseIf strItemVisitURL.Contains("EditForm.aspx") Then
            strActionDescription = "Edit properties"
        ElseIf strItemVisitURL.Contains("DispForm.aspx") Then
            strActionDescription = "View properties"
        ElseIf strItemVisitURL.Contains("AllItems.aspx") Then
            strActionDescription = "View items"
        ElseIf strItemVisitURL.Contains("NewForm.aspx") Then
            strActionDescription = "New item"
        Else
            strActionDescription = "View items"
        End If
        Return strActionDescription
    End Function

    ''' <summary>
    ''' This function gets the List Item Fields from the given URLQuery Entries.
    ''' </summary>
    ''' <param name="uriQuery"> Uri Query column entries from the usage logs</param>
    ''' <param name="strItemURL"> Item URL </param>
    ''' <param name="strFileName">Item Name</param>
    ''' <param name="intItemThroughID"> Item ID</param>
    Public Function ResolveFolderFromQuery(ByVal uriQuery As String, ByRef strItemURL As String, ByRef strFileName As String, ByRef intItemThroughID As Integer) As Boolean
        ' The results come back through the ByRef arguments. No Return is executed, so the
        ' function value is the Boolean default, False.
        Dim strRootFolderDecode As String = ""
        Dim strURlQueryArray As String = ""
        Dim ObjFolderSP As SPFolder = Nothing
        Try
            ' 11 is the length of "RootFolder=". When the query starts with it, the value runs up
            ' to the first '&' or to the end.
            If uriQuery.StartsWith("RootFolder=") Then
                If uriQuery.Contains("&") Then
                    strRootFolderDecode = uriQuery.Substring(0, uriQuery.IndexOf("&"))
                    strRootFolderDecode = strRootFolderDecode.Substring(11)
                Else
                    strRootFolderDecode = uriQuery.Substring(11)
                End If
            Else
                Dim splitURIQuery() As String
                ' Otherwise the first '&'-separated parameter that starts with "RootFolder="
                ' supplies the value. The value is passed on without URL decoding.
                splitURIQuery = uriQuery.Split("&"c)
                Dim i As Integer
                For i = 0 To splitURIQuery.Length - 1
                    strURlQueryArray = splitURIQuery(i)
                    If strURlQueryArray.StartsWith("RootFolder=") Then
                        strRootFolderDecode = strURlQueryArray.Substring(11)
                        Exit For
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(strRootFolderDecode) Then
                ' The folder is read from the site opened at _web.Url. Its name and URL fill the
                ' ByRef outputs.
                ObjFolderSP = GetFolderByUrl(strRootFolderDecode)
                If Not ObjFolderSP Is Nothing Then
                    strFileName = ObjFolderSP.Name
                    strItemURL = ObjFolderSP.Url
                    ' The ID lookup uses "%2f" and "%2F" turned into "/", but the stored URL has
                    ' them removed. "Docs%2fB" is looked up as "Docs/B" and stored as
                    ' "DocsB".
                    strItemURL = strItemURL.Replace("%2f", "/")
                    strItemURL = strItemURL.Replace("%2F", "/")
                    intItemThroughID = GetListItemId("", Trim(strItemURL))
                    strItemURL = ObjFolderSP.Url
                    strItemURL = strItemURL.Replace("%2f", "")
                    strItemURL = strItemURL.Replace("%2F", "")
                End If
            End If
        Catch GetListItemField_Ex As Exception
            ' A failure is logged with the query and folder value; any outputs already assigned
            ' keep their values.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                "GetListItemFields()", "uriQuery=" & uriQuery, "folderURL=" & strRootFolderDecode, GetListItemField_Ex.Message)
        Finally
            If Not ObjFolderSP Is Nothing Then
                ' GetFolderByUrl opened the folder's web and its site; both are disposed once the
                ' folder has been read.
                Dim folderSite As SPSite = ObjFolderSP.ParentWeb.Site
                ObjFolderSP.ParentWeb.Dispose()
                folderSite.Dispose()
                ObjFolderSP = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Opens the site at _web.Url and returns its folder for the given URL. Returns Nothing for an
    ''' empty URL or when opening fails. The caller disposes the folder's ParentWeb and its Site.
    ''' </summary>
    Public Function GetFolderByUrl(ByVal listFolderURL As String) As SPFolder
        Dim strItemName As String = ""
        Dim objSPSite As SPSite = Nothing
        Dim objSPWeb As SPWeb = Nothing
        Dim objSPFolder As SPFolder = Nothing
        Dim objSPListItem As SPListItem = Nothing
        'Return items for the given item URL
        Try
            If Not listFolderURL = "" Then
                ' A new SPSite on _web.Url, and OpenWeb on it, gives the web at that URL, so the
                ' folder URL is looked up relative to _web's own address.
                objSPSite = New SPSite(_web.Url)
                If Not objSPSite Is Nothing Then
                    objSPWeb = objSPSite.OpenWeb
                    If Not objSPWeb Is Nothing Then
                        objSPFolder = objSPWeb.GetFolder(listFolderURL)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                    "GetListFolderItemInstanceUsingURL()", ex.Message)
        Finally
            ' Without a folder to hand back, the web and site opened here are disposed here.
            If objSPFolder Is Nothing Then
                If objSPWeb IsNot Nothing Then objSPWeb.Dispose()
                If objSPSite IsNot Nothing Then objSPSite.Dispose()
            End If
            ' Clearing these locals does not affect the folder returned, which still refers to the
            ' web and site opened here.
            objSPSite = Nothing
            objSPWeb = Nothing
        End Try
        Return objSPFolder
    End Function
#End Region

End Class
