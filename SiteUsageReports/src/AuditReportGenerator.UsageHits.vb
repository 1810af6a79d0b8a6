' Builds per-library usage figures for a site report from two sources: IIS log files read from
' disk, and SharePoint's own usage data. ReportIisLogHits reads each log's #Fields header to find
' column positions, then hands each data line to the list-visit or deleted-item writer chosen by
' _reportLabel. WriteListHitsFromIisLog totals rows read from the UsageListHitsTable table, while
' WriteListHitsFromUsageData totals rows from SPWeb.GetUsageData; both add one row to
' _reportTable, push it through _reportAdapter, clear the table and dispose the web they are
' given. CollectHitsForScope fills the shared ListOfUrlToCalculateData with web URLs for the
' chosen scope.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Threading

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Imports Pelvera
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter


    ''' <summary>
    ''' Reads the IIS log files and records the list visits or deleted items found in them.
    ''' </summary>
    Public Sub ReportIisLogHits(ByVal IsWebAppScope As Boolean, Optional ByVal objWebapp As SPWebApplication = Nothing, Optional ByVal WebAppUrl As String = "")
        ' iisLogFolder is the source of logs in farm scope and is also deleted at the end of every
        ' run, in either scope.
        Dim iisLogFolder As String
        Dim detailFilePath As String = ""
        iisLogFolder = Path.Combine(PELMEDOR.Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")

        ' Starts as an empty array so that, when the folder is missing, the For Each runs zero
        ' times and only the cleanup runs.
        Dim iisLogFiles(-1) As String
        Dim iisLogContents() As String
        Dim hadError As Boolean = False
        ' Every runtime error jumps to ErrorHandler, which logs it, sets hadError and resumes at
        ' the statement after the failing one; hadError is how the code below learns that a step
        ' failed.
        On Error GoTo ErrorHandler

        If IsWebAppScope = True Then

            ' In web application scope the WebAppUrl argument is read as the path of a single log
            ' file.
            Array.Resize(iisLogFiles, 1)
            iisLogFiles(0) = WebAppUrl
        Else


            If Directory.Exists(iisLogFolder) = True Then

                iisLogFiles = Directory.GetFiles(iisLogFolder)
            End If
        End If
        Dim progressvalue As Integer = 0
        Dim iterationcount As Integer = iisLogFiles.Length
        Dim filecount As Integer = 0
        For Each iisLogFile As String In iisLogFiles
            Dim structParsedData As String

            Dim fieldValues As String

            Dim startDateIndex As Integer
            Dim startTimeIndex As Integer
            Dim cs_uri_stem_index As Integer
            Dim cs_uri_query_index As Integer
            Dim userIndex As Integer

            'Filter url
            Dim listUri As String

            Dim fieldsHeaderIndex As Integer
            Dim fieldsHeaderFieldCount As Integer
            Dim fieldsHeaderLine As String

            Dim startDate As Date
            Dim startTime As Date
            Dim endSourceName As String
            Dim finalQueryString As String
            Dim finalQueryUser As String

            detailFilePath = ""
            detailFilePath = iisLogFile

            filecount += 1

            ' Percentage of files started; for example, the 3rd of 4 files gives 3*100/4 = 75.
            progressvalue = CInt((filecount * 100) / iterationcount)

            ' Cleared before the read, so headerFailed below reflects only errors raised while
            ' reading and parsing the header of this file.
            hadError = False
            iisLogContents = IO.File.ReadAllLines(iisLogFile)

            'Get index of the fields header line
            fieldsHeaderIndex = Array.FindIndex(iisLogContents, 0, iisLogContents.Length, AddressOf IsFieldsHeaderLine)
            ' If no line satisfies IsFieldsHeaderLine, FindIndex returns -1 and this index fails,
            ' so through ErrorHandler hadError becomes True and the file's data lines are skipped.
            fieldsHeaderLine = iisLogContents(fieldsHeaderIndex)

            fieldValues = Trim(fieldsHeaderLine.Replace("#Fields:", ""))

            fieldsHeaderFieldCount = 0
            endSourceName = ""
            structParsedData = ""

            ' Field names are split on single spaces, and their positions match the positions of
            ' values on each data line split the same way.
            Dim fieldNames() As String = fieldValues.Split(" ")
            fieldsHeaderFieldCount = fieldNames.Length

            ' Every index defaults to 0, so date and time fall back to column 0 when absent, while
            ' the three optional fields are set to -1 below and their values are then left empty.
            startDateIndex = 0
            startTimeIndex = 0
            cs_uri_stem_index = 0
            cs_uri_query_index = 0
            userIndex = 0


            If Not String.IsNullOrEmpty(fieldValues) Then

                If Not fieldValues.Contains("cs-uri-stem") Then
                    cs_uri_stem_index = -1
                End If

                If Not fieldValues.Contains("cs-uri-query") Then
                    cs_uri_query_index = -1
                End If
                If Not fieldValues.Contains("cs-username") Then

                    userIndex = -1

                End If

            End If

            ' For example, "date time s-ip cs-method cs-uri-stem cs-uri-query s-port cs-username"
            ' gives date 0, time 1, stem 4, query 5 and user 7.
            For fieldIndex As Integer = 0 To fieldNames.Length - 1
                If fieldNames(fieldIndex) = "date" Then
                    startDateIndex = fieldIndex
                ElseIf fieldNames(fieldIndex) = "time" Then
                    startTimeIndex = fieldIndex
                ElseIf fieldNames(fieldIndex) = "cs-uri-stem" Then
                    cs_uri_stem_index = fieldIndex
                ElseIf fieldNames(fieldIndex) = "cs-uri-query" Then
                    cs_uri_query_index = fieldIndex
                ElseIf fieldNames(fieldIndex) = "cs-username" Then
                    userIndex = fieldIndex
                End If
            Next

            ' Snapshot of hadError after header handling; if any header step failed, no line of
            ' this file is processed.
            Dim headerFailed As Boolean = hadError
            ' Starts at the second line; blank lines and lines starting with "#" are passed over
            ' inside the loop.
            For logLineIndex As Integer = 1 To iisLogContents.Length - 1
                If Not headerFailed AndAlso Not String.IsNullOrEmpty(Trim(iisLogContents(logLineIndex))) Then

                    If Not iisLogContents(logLineIndex).StartsWith("#") Then
                        ' Reset for each line, so a failure on one line blocks only that line's
                        ' write through the Not hadError checks below.
                        hadError = False
                        finalQueryString = ""
                        listUri = ""
                        finalQueryUser = ""

                        ' Date and time come from separate columns into separate Date values; a
                        ' value that won't convert raises an error, and ErrorHandler leaves
                        ' hadError True for this line.
                        startDate = CType(iisLogContents(logLineIndex).Split(" ").GetValue(startDateIndex), Date)
                        startTime = CType(iisLogContents(logLineIndex).Split(" ").GetValue(startTimeIndex), Date)
                        If cs_uri_stem_index <> -1 Then
                            listUri = iisLogContents(logLineIndex).Split(" ").GetValue(cs_uri_stem_index)
                        End If

                        If cs_uri_query_index <> -1 Then
                            finalQueryString = iisLogContents(logLineIndex).Split(" ").GetValue(cs_uri_query_index)
                        End If

                        If userIndex <> -1 Then
                            finalQueryUser = iisLogContents(logLineIndex).Split(" ").GetValue(userIndex)
                        End If

                        ' List visits are written only for requests with a user: an empty user
                        ' field or IIS's "-" placeholder is skipped.
                        If Not hadError AndAlso _reportLabel = "List Visits" Then
                            If Not String.IsNullOrEmpty(finalQueryUser) Then
                                If finalQueryUser <> "-" Then

                                    WriteListVisitsToDb(finalQueryString, listUri, finalQueryUser, startDate, startTime)

                                End If
                            End If
                        ElseIf Not hadError AndAlso _reportLabel = "Last Deleted Items (Library only)" Then
                            ' Deleted-item data is passed on for every data line, with whatever
                            ' user value, if any, the line holds.
                            WriteDeletedItemsToDb(objWebapp, finalQueryUser, startDate, finalQueryString, startTime)
                        End If

                    End If

                End If

            Next

            If iisLogContents.Length > 0 Then
                Array.Clear(iisLogContents, 0, iisLogContents.Length - 1)
            End If
            fieldNames = Nothing

        Next
        iisLogFiles = Nothing
        iisLogContents = Nothing

        ' Removes the log folder and everything under it once all files are handled, so the same
        ' logs are not read on a later call.
        If Directory.Exists(iisLogFolder) Then
            Directory.Delete(iisLogFolder, True)
        End If
        ' Exit Sub keeps normal flow from falling into the handler below.
        Exit Sub
ErrorHandler:

        ' With no current file only the message is logged; otherwise the file path and the file
        ' counts are added.
        If String.IsNullOrEmpty(detailFilePath) Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description)
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description, "IIS log File: " & detailFilePath, _
                                                        "Total files: " & iterationcount & " , Current file count: " & filecount)
        End If
        hadError = True
        ' Resume Next continues with the statement after the one that raised the error, so work
        ' carries on in the same file and loop.
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds one report row for a library from stored IIS hit rows for its folder and every path
    ''' under it, saves it through _reportAdapter, and disposes detailForWeb in both the normal and
    ''' the error path, so the caller must not use that web afterwards.
    ''' </summary>
    Private Sub WriteListHitsFromIisLog(ByVal detailForWeb As SPWeb, ByVal documentLib As SPList)

        Dim documentTable As DataTable
        Try

            ReportProgress("Retrieving " & _reportLabel & " information for '" & documentLib.Title & "' in '" & detailForWeb.Title & "'", 0)

            Dim hitCountForAList As Long
            Dim lastAccessedDate As Date = Date.MinValue
            Dim lastAccessedDateHit As Long
            Dim last31DaysHit As Long
            Dim hasWeblistInfo As Boolean = False
            ' Created before the query, so that when the query fails and is logged below the table
            ' is empty rather than Nothing, and a zero-hit row is still written.
            documentTable = New DataTable("SiteUsage")

            Try
                Using connection As SqlConnection = PELMEDOR.Data.OpenConnection(PELMEDOR.Common.AppDatabaseName, False, "", "")
                    Dim webUrl As String
                    Dim listUrl As String

                    webUrl = detailForWeb.ServerRelativeUrl
                    listUrl = documentLib.RootFolder.ServerRelativeUrl
                    Using sqlCommandGetUsageData As SqlCommand = New SqlCommand("Select * from UsageListHitsTable" & PELMEDOR.Common.TaskTableName & " where (url = @listRootUrl or url like @listUrl)", connection)
                        ' The library folder and everything beneath it are included.
                        sqlCommandGetUsageData.Parameters.AddWithValue("@listRootUrl", listUrl)
                        ' For example, "/sites/a/Docs" matches itself and "/sites/a/Docs/x.aspx",
                        ' but not "/sites/a/Docs2".
                        sqlCommandGetUsageData.Parameters.AddWithValue("@listUrl", listUrl & "/%")

                        Dim listHitsAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommandGetUsageData)
                        Dim commands As SqlCommandBuilder = New SqlCommandBuilder(listHitsAdapter)
                        listHitsAdapter.Fill(documentTable)
                    End Using
                End Using

            Catch exSubsite As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsInfoIntoDBBasedOnIISLog()", "IISBased", exSubsite.Message & vbTab & detailForWeb.Url)

            End Try

            If Not documentTable Is Nothing Then

                ' Select with no filter and no sort returns all current rows in table order.
                Dim sortedDataRows() As DataRow = documentTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)

                Dim currentCultureInfo As CultureInfo = New CultureInfo(detailForWeb.Locale.LCID, False)
                Dim currentUtcDate As DateTime = DateTime.UtcNow
                For Each usageRow As DataRow In sortedDataRows

                    Dim listUriIIS = CStr(usageRow.Item(0))

                    ' Columns are read by position: 2 adds to total hits, 5 to 31-day hits, 3 is
                    ' an access date and 4 the hits on that date.
                    hitCountForAList = hitCountForAList + usageRow(2)
                    last31DaysHit = last31DaysHit + usageRow(5)
                    ' Keeps the latest date and sums hits on ties: rows (D1, 3), (D2, 5), (D2, 2)
                    ' with D2 later than D1 give D2 and 7.
                    If usageRow(3) > lastAccessedDate Then
                        lastAccessedDate = usageRow(3)
                        lastAccessedDateHit = usageRow(4)
                    ElseIf usageRow(3) = lastAccessedDate Then
                        lastAccessedDateHit = lastAccessedDateHit + usageRow(4)

                    End If
                    hasWeblistInfo = True
                Next

                If Not sortedDataRows Is Nothing Then sortedDataRows = Nothing

                Dim listReportTableRow As DataRow
                listReportTableRow = _reportTable.NewRow
                Dim statusShown As Boolean = False

                ' With no rows the library still gets a row, with zero hits and null 31-day hits
                ' and access date.
                If hasWeblistInfo Then

                    listReportTableRow.Item("Web URL") = detailForWeb.Url
                    listReportTableRow.Item("Web Title") = detailForWeb.Title
                    listReportTableRow.Item("List URL") = documentLib.RootFolder.ServerRelativeUrl
                    listReportTableRow.Item("List Name") = documentLib.Title
                    listReportTableRow.Item("Total Hits") = hitCountForAList
                    listReportTableRow.Item("Last 31 day hits") = last31DaysHit
                    listReportTableRow.Item("Last Accessed Date") = lastAccessedDate
                    listReportTableRow.Item("Last Accessed Date Hits") = lastAccessedDateHit
                Else

                    listReportTableRow.Item("Web URL") = detailForWeb.Url
                    listReportTableRow.Item("Web Title") = detailForWeb.Title
                    listReportTableRow.Item("List URL") = documentLib.RootFolder.ServerRelativeUrl
                    listReportTableRow.Item("List Name") = documentLib.Title
                    listReportTableRow.Item("Total Hits") = 0
                    listReportTableRow.Item("Last 31 day hits") = DBNull.Value
                    listReportTableRow.Item("Last Accessed Date") = DBNull.Value
                    listReportTableRow.Item("Last Accessed Date Hits") = 0

                End If

                _reportTable.Rows.Add(listReportTableRow)
                If Not listReportTableRow Is Nothing Then listReportTableRow = Nothing

                ' Update sends the single new row; clearing afterward leaves _reportTable empty
                ' for the next call.
                _reportAdapter.Update(_reportTable)

                _reportTable.Rows.Clear()
                ' statusShown is local and starts False, so this message is sent on every call.
                If Not statusShown Then
                    Me.ReportProgress("Retrieving details for '" & detailForWeb.Title & "'", 0)
                    statusShown = True
                End If
            End If
            If Not documentTable Is Nothing Then documentTable = Nothing
            detailForWeb.Dispose()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & detailForWeb.Url)
            detailForWeb.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one report row for a library from SharePoint usage data for the last month, subject
    ''' to the configured date range, saves it through _reportAdapter and disposes detailForWeb.
    ''' Unlike the IIS variant, no row is written when no usage entry falls in range, and the List
    ''' URL column is not set.
    ''' </summary>
    Private Sub WriteListHitsFromUsageData(ByVal detailForWeb As SPWeb, ByVal documentLib As SPList)

        Dim RptListName As String
        Dim last31DaysHit As Long
        Dim lastAccessedDate As DateTime
        Dim lastAccessedDateHit As Long
        Dim hitCountForAList As Long
        Dim objSiteData As DataTable
        Dim sortedDataRows() As DataRow

        Dim columnCount As Integer

        Dim currentCultureInfo As System.Globalization.CultureInfo

        Dim currentUtcDate As DateTime
        Dim needProcessUsageItem As Boolean
        Dim hasWeblistInfo As Boolean
        Try

            ReportProgress("Retrieving " & _reportLabel & " information for '" & documentLib.Title & "' in '" & detailForWeb.Title & "'", 0)
            RptListName = ""
            hasWeblistInfo = False
            objSiteData = New DataTable("SiteUsage")
            ' The new table is replaced by whatever GetUsageData returns; a Nothing result skips
            ' the report entirely.
            objSiteData = detailForWeb.GetUsageData(SPUsageReportType.url, SPUsagePeriodType.lastMonth)

            If Not objSiteData Is Nothing Then

                sortedDataRows = objSiteData.Select(Nothing, Nothing, DataViewRowState.CurrentRows)
                currentCultureInfo = New System.Globalization.CultureInfo(detailForWeb.Locale.LCID, False)
                currentUtcDate = System.DateTime.UtcNow
                For Each currentDataRow As DataRow In sortedDataRows

                    ' Columns 1 and 0 are joined and lowercased, so the library match below is a
                    ' case-insensitive test for a page under the library's folder (not under a
                    ' longer folder name that starts with it).
                    RptListName = currentDataRow.Item(1).ToString & "/" & currentDataRow.Item(0).ToString
                    RptListName = RptListName.ToLower
                    If RptListName.StartsWith(documentLib.RootFolder.Url.ToLower & "/") Then
                        needProcessUsageItem = False

                        ' Column 4 is parsed with the web's locale and treated as UTC; on failure
                        ' TryParse sets currentUtcDate to DateTime.MinValue, which falls before
                        ' any start date set below.
                        If (Not DateTime.TryParse(currentDataRow.Item(4), currentCultureInfo, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, currentUtcDate)) Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", currentDataRow.Item(4))
                        End If

                        ' The range settings below are written to shared PELMEDOR.Common fields
                        ' once for each matching row, so other code reading them sees the last
                        ' values set here.
                        If _isScheduledTask And _reportDays = 0 Then
                            PELMEDOR.Common.ReportDaysOptionSelected = False
                        End If
                        If _dateRangeOption = "Last N Days" Then

                            If Not _isScheduledTask Then
                                If PELMEDOR.Common.IsReportDaysDateRangeChanged Then
                                    _reportDays = PELMEDOR.Common.ReportDays

                                End If
                            End If
                            ' For example, _reportDays = 7 spans from 00:00 UTC seven days ago to
                            ' the current UTC time.
                            PELMEDOR.Common.ReportStartDate = DateTime.UtcNow.Date.AddDays(-_reportDays)
                            PELMEDOR.Common.ReportEndDate = DateTime.UtcNow

                            needProcessUsageItem = (Not ((currentUtcDate < PELMEDOR.Common.ReportStartDate) OrElse (currentUtcDate > PELMEDOR.Common.ReportEndDate)))
                        Else
                            If _dateRangeOption = "Today" Then

                                PELMEDOR.Common.ReportStartDate = Date.Now.Date
                                ' Today and Yesterday each span one local day, from 00:00:00 to
                                ' 23:59:59.
                                PELMEDOR.Common.ReportEndDate = PELMEDOR.Common.ReportStartDate.AddDays(1.0).AddSeconds(-1.0)

                            ElseIf _dateRangeOption = "Yesterday" Then

                                PELMEDOR.Common.ReportStartDate = Date.Now.Date.AddDays(-1.0)
                                PELMEDOR.Common.ReportEndDate = PELMEDOR.Common.ReportStartDate.AddDays(1.0).AddSeconds(-1.0)

                            ElseIf _dateRangeOption = "This Week" Then

                                PELMEDOR.Common.ReportStartDate = Now.Date
                                Dim firstdayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                ' Steps back one day at a time to the culture's first weekday;
                                ' Thursday with a Monday start moves back three days, and today is
                                ' kept if it already is that day.
                                While PELMEDOR.Common.ReportStartDate.DayOfWeek <> firstdayOfWeek
                                    PELMEDOR.Common.ReportStartDate = PELMEDOR.Common.ReportStartDate.AddDays(-1.0)
                                End While

                                PELMEDOR.Common.ReportEndDate = Date.Now

                            ElseIf _dateRangeOption = "Last Week" Then

                                PELMEDOR.Common.ReportStartDate = Now.Date
                                Dim firstdayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                While PELMEDOR.Common.ReportStartDate.DayOfWeek <> firstdayOfWeek
                                    PELMEDOR.Common.ReportStartDate = PELMEDOR.Common.ReportStartDate.AddDays(-1.0)
                                End While
                                ' Last Week is the seven days before this week's start, ending one
                                ' second before it.
                                PELMEDOR.Common.ReportStartDate = PELMEDOR.Common.ReportStartDate.AddDays(-7)
                                PELMEDOR.Common.ReportEndDate = PELMEDOR.Common.ReportStartDate.AddDays(7)
                                PELMEDOR.Common.ReportEndDate = PELMEDOR.Common.ReportEndDate.AddSeconds(-1.0)

                            ElseIf _dateRangeOption = "Custom" Then
                                PELMEDOR.Common.ReportStartDate = _customStartDate
                                PELMEDOR.Common.ReportEndDate = _customEndDate
                            End If

                            needProcessUsageItem = (Not ((currentUtcDate < PELMEDOR.Common.ReportStartDate) OrElse (currentUtcDate > PELMEDOR.Common.ReportEndDate)))
                        End If
                        ' The range decides only whether a report row is written; the totals below
                        ' take every row under the library, in range or not.
                        If needProcessUsageItem = True Then
                            hasWeblistInfo = needProcessUsageItem
                        End If

                        ' Columns are read by position: 2 adds to total hits, 3 to 31-day hits,
                        ' and at 4 the parsed date is compared; a newer date replaces the hit
                        ' count with column 5, and an equal date adds column 5 to it.
                        For columnCount = 0 To objSiteData.Columns.Count - 1
                            If columnCount = 2 Then
                                hitCountForAList = hitCountForAList + currentDataRow(columnCount)
                            ElseIf columnCount = 3 Then
                                last31DaysHit = last31DaysHit + currentDataRow(3)
                            ElseIf columnCount = 4 Then
                                If lastAccessedDate.CompareTo(currentUtcDate) = -1 Then
                                    lastAccessedDate = currentUtcDate
                                    lastAccessedDateHit = currentDataRow(columnCount + 1)
                                ElseIf lastAccessedDate.CompareTo(currentUtcDate) = 0 Then
                                    lastAccessedDate = currentUtcDate
                                    lastAccessedDateHit = lastAccessedDateHit + currentDataRow(5)
                                End If
                            End If

                        Next

                    End If

                Next
                If Not sortedDataRows Is Nothing Then sortedDataRows = Nothing


                If hasWeblistInfo Then
                    Dim listReportTableRow As DataRow
                    listReportTableRow = _reportTable.NewRow

                    listReportTableRow.Item("Web URL") = detailForWeb.Url
                    listReportTableRow.Item("Web Title") = detailForWeb.Title
                    listReportTableRow.Item("List Name") = documentLib.Title
                    listReportTableRow.Item("Total Hits") = hitCountForAList
                    listReportTableRow.Item("Last 31 day hits") = last31DaysHit
                    listReportTableRow.Item("Last Accessed Date") = lastAccessedDate
                    listReportTableRow.Item("Last Accessed Date Hits") = lastAccessedDateHit

                    _reportTable.Rows.Add(listReportTableRow)
                    If Not listReportTableRow Is Nothing Then listReportTableRow = Nothing

                    _reportAdapter.Update(_reportTable)

                    _reportTable.Rows.Clear()

                End If
            End If

            If Not objSiteData Is Nothing Then objSiteData = Nothing
            detailForWeb.Dispose()


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDBBasedOnUsageData()", ex.Message & vbTab & detailForWeb.Url)
            detailForWeb.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Resets the shared ListOfUrlToCalculateData and fills it for the current _reportScope: scopes
    ''' 2 and 3 add only the selected web's URL, scope 1 adds it and every subweb found below it,
    ''' and any other value leaves the list empty. selectedWeb is not disposed here.
    ''' </summary>
    Public Sub CollectHitsForScope(ByVal selectedWeb As SPWeb)
        Try
            PELMEDOR.Common.ListOfUrlToCalculateData.Clear()
            If _reportScope = 3 Then
                Try
                    PELMEDOR.Common.ListOfUrlToCalculateData.Add(selectedWeb.Url)
                Catch scopeEx As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", scopeEx.Message & vbTab & "Scope 3")
                End Try
            ElseIf _reportScope = 2 Then
                Try
                    PELMEDOR.Common.ListOfUrlToCalculateData.Add(selectedWeb.Url)
                Catch scopeEx As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", scopeEx.Message & vbTab & "Scope 2")
                End Try
            ElseIf _reportScope = 1 Then
                Try
                    PELMEDOR.Common.ListOfUrlToCalculateData.Add(selectedWeb.Url)
                    ' The parent URL is added first, then its descendants depth-first.
                    CollectSubWebs(selectedWeb)
                Catch scopeEx As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", scopeEx.Message, "Scope 1")
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, selectedWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the URL of each subweb the current user can reach, depth-first, so a root R with
    ''' children A (which has child A1) and B yields R, A, A1, B. Each subweb is disposed in Finally
    ''' after its own subtree has been visited.
    ''' </summary>
    Private Sub CollectSubWebs(ByVal parentWeb As SPWeb)
        Dim parentWebUrl As String = String.Empty
        Dim subWebs As SPWebCollection
        Dim subWeb As SPWeb
        Try
            parentWebUrl = parentWeb.Url
            subWebs = parentWeb.GetSubwebsForCurrentUser()
            For Each subWeb In subWebs
                Try
                    ' Return leaves only this level, and Finally still disposes the current
                    ' subweb; each enclosing level checks again before its next subweb.
                    If ShouldCancelCollection() Then
                        Return
                    End If
                    PELMEDOR.Common.ListOfUrlToCalculateData.Add(subWeb.Url)
                    CollectSubWebs(subWeb)
                Catch subWebEx As Exception
                    ' A failure on one subweb is logged and the loop moves on to the next sibling.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", "Enumerating each subwebs", subWebEx.Message)
                Finally
                    If subWeb IsNot Nothing Then
                        subWeb.Dispose()
                        subWeb = Nothing
                    End If
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", ex.Message, parentWebUrl)
        End Try
    End Sub

End Class
