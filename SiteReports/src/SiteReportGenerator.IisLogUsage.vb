' Reads downloaded IIS logs and turns per-site usage data from a SQL table into rows of the site
' report. LoadIisLogFiles walks each log file in W3C extended format and finds the column
' positions from its #Fields directive. For the "Site User Logon" report it writes the status of
' each request that has a named user to the error log, then deletes the download folder.
' WriteSiteUsageInfo reads per-user hit totals for one web and everything under its URL, then
' deletes those usage rows. It writes one report row per user, or one empty row, through
' _reportAdapter, records site figures in shared dictionaries keyed by URL, and disposes the SPWeb
' it is given.
Imports System.IO
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region "Variables"
#End Region

    ''' <summary>
    ''' Sorts values and stores each distinct string once, in ascending order, in uniqueValues,
    ''' growing that array by one element for each new value; for {"b","a","b"} the result is
    ''' {"a","b"}. sortedValues refers to the same array as values, so the caller's array is left
    ''' sorted too. An empty input leaves uniqueValues as it was passed in. Any exception is logged,
    ''' and whatever was collected before it stays in uniqueValues.
    ''' </summary>
    Private Sub SortUnique(ByVal values() As String, ByRef uniqueValues() As String)
        Dim sortedValues() As String
        Dim uniqueCount As Integer = 0
        Dim index As Integer
        Try
            sortedValues = values
            Array.Sort(sortedValues)
            For index = 0 To sortedValues.Length - 1
                ' The first element is always new, so it starts the array; Array.Resize also
                ' creates the array when uniqueValues is Nothing. Later elements are compared only
                ' with their predecessor, which finds duplicates only because the array is sorted.
                If index = 0 Then
                    Array.Resize(uniqueValues, uniqueCount + 1)
                    uniqueValues(0) = sortedValues(0)
                    uniqueCount = uniqueCount + 1
                ElseIf sortedValues(index - 1) <> sortedValues(index) Then
                    Array.Resize(uniqueValues, uniqueCount + 1)
                    uniqueValues(uniqueCount) = sortedValues(index)
                    uniqueCount = uniqueCount + 1
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetUniqueHeaderArrayElements()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the downloaded IIS log files line by line and logs the status of requests made by known users.
    ''' </summary>
    ''' <param name="useSpecificLogFile">True to read only the log file given in logFilePath</param>
    ''' <param name="logFilePath">The log file to read when useSpecificLogFile is True</param>
    ''' <remarks></remarks>
    Public Sub LoadIisLogFiles(ByVal useSpecificLogFile As Boolean, Optional ByVal specificSite As SPWebApplication = Nothing, Optional ByVal logFilePath As String = "")

        ' All downloaded logs are read from this folder under the common application data path,
        ' and the whole folder is deleted once processing ends.
        Dim IISLogFolderPath As String = Path.Combine(Pelvera.PELMEDOR.Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")
        Dim dataFromLine() As String
        Dim lineFields() As String
        Dim lineFieldsCount As Integer
        Dim FileName As String = ""
        Dim LogFiles() As String = New String() {}
        Dim DateColumnIndex As Integer
        Dim TimeColumnIndex As Integer
        Dim SitesRelativeURLColumnIndex As Integer
        Dim UserNameColumnIndex As Integer
        Dim StatusColumnIndex As Integer
        Dim SitesRelativeURL As String
        Dim SitesUserName As String
        Dim LogDate As DateTime
        Dim LogTime As DateTime
        Dim LogStatus As String

        Dim PercentageCompleted As Integer
        Dim IISFileName As String
        Dim ActualCount As Integer = 0
        Dim TotalCount As Integer
        Dim fileLineIndex As Integer
        ' Any run-time error jumps to FinishThisTask, which logs it and resumes at the statement
        ' after the one that failed, so one bad line or file does not stop the loop.
        On Error GoTo FinishThisTask
        ' With useSpecificLogFile set, only logFilePath is read. Otherwise every file in the
        ' download folder is read, and a missing folder leaves LogFiles empty so the loop below
        ' does nothing.
        If useSpecificLogFile Then
            ReDim Preserve LogFiles(0)
            LogFiles(0) = logFilePath
        Else
            If Directory.Exists(IISLogFolderPath) Then
                LogFiles = Directory.GetFiles(IISLogFolderPath)
            End If
        End If

        TotalCount = LogFiles.Length
        ActualCount = 0
        For Each IISFileName In LogFiles
            FileName = IISFileName
            ActualCount = ActualCount + 1
            ' With three files, the second gives (2 * 100) / 3 = 66.67, which is stored as 67 in
            ' the Integer.
            PercentageCompleted = (ActualCount * 100) / TotalCount
            ' The whole file is loaded into memory at once, with one element per log line.
            dataFromLine = File.ReadAllLines(IISFileName)
            If (dataFromLine.Length > 0) Then
                ' Column layout comes from the line that IsFieldsHeaderLine accepts. The
                ' "#Fields:" prefix is removed and the rest trimmed, leaving only the field names
                ' separated by spaces.
                Dim indexOfDataFields As Integer = Array.FindIndex(dataFromLine, 0, dataFromLine.Length, AddressOf IsFieldsHeaderLine)
                Dim a_Line As String = Trim(dataFromLine(indexOfDataFields).Replace("#Fields:", ""))

                lineFieldsCount = 0

                lineFields = a_Line.Split(" ")
                lineFieldsCount = lineFields.Length

                ' Indexes start at 0, so date and time fall back to the first column when their
                ' names are missing from the header.
                DateColumnIndex = 0
                TimeColumnIndex = 0
                SitesRelativeURLColumnIndex = 0
                UserNameColumnIndex = 0
                StatusColumnIndex = 0

                ' URL, user name and status are optional. A value of -1 marks a field whose name
                ' is absent, so that value stays empty below instead of being read from column 0.
                If Not String.IsNullOrEmpty(a_Line) Then
                    If Not a_Line.Contains("cs-uri-stem") Then
                        SitesRelativeURLColumnIndex = -1
                    End If
                    If Not a_Line.Contains("cs-username") Then
                        UserNameColumnIndex = -1
                    End If
                    If Not a_Line.Contains("sc-status") Then
                        StatusColumnIndex = -1
                    End If
                End If

                ' Each position is the field's index in the header, which matches the split data
                ' lines. For "date time s-ip cs-method cs-uri-stem cs-username sc-status", date is
                ' 0, time 1, cs-uri-stem 4, cs-username 5 and sc-status 6.
                For i As Integer = 0 To lineFields.Length - 1
                    If lineFields(i) = "date" Then
                        DateColumnIndex = i
                    ElseIf lineFields(i) = "time" Then
                        TimeColumnIndex = i
                    ElseIf lineFields(i) = "cs-uri-stem" Then
                        SitesRelativeURLColumnIndex = i
                    ElseIf lineFields(i) = "cs-username" Then
                        UserNameColumnIndex = i
                    ElseIf lineFields(i) = "sc-status" Then
                        StatusColumnIndex = i
                    End If
                Next

                ' Starts at the second line and skips blank lines and every line beginning with
                ' "#", so only request entries are parsed.
                For fileLineIndex = 1 To dataFromLine.Length - 1
                    If Not String.IsNullOrEmpty(Trim(dataFromLine(fileLineIndex))) Then
                        If Not dataFromLine(fileLineIndex).StartsWith("#") Then
                            SitesRelativeURL = ""
                            SitesUserName = ""
                            LogStatus = ""

                            ' Each value is taken by splitting the line on spaces and indexing the
                            ' result with the header position. CDate converts the date and time
                            ' text using the current culture.
                            LogDate = CDate(dataFromLine(fileLineIndex).Split(" ").GetValue(DateColumnIndex))
                            LogTime = CDate(dataFromLine(fileLineIndex).Split(" ").GetValue(TimeColumnIndex))
                            If Not (SitesRelativeURLColumnIndex = -1) Then
                                SitesRelativeURL = dataFromLine(fileLineIndex).Split(" ").GetValue(SitesRelativeURLColumnIndex)
                            End If
                            If Not (UserNameColumnIndex = -1) Then
                                SitesUserName = dataFromLine(fileLineIndex).Split(" ").GetValue(UserNameColumnIndex)
                            End If
                            If Not (StatusColumnIndex = -1) Then
                                LogStatus = dataFromLine(fileLineIndex).Split(" ").GetValue(StatusColumnIndex)
                            End If

                            ' Only the "Site User Logon" report uses the parsed values, and only
                            ' for requests with a user name. "-" is the W3C placeholder for an
                            ' empty field, so anonymous requests are skipped.
                            If _reportName = "Site User Logon" Then

                                If (Not String.IsNullOrEmpty((SitesUserName))) Then
                                    If Not (SitesUserName = "-") Then

                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", ("status: " & LogStatus))

                                    End If
                                End If
                            End If

                        End If
                    End If
                Next
                If (dataFromLine.Length > 0) Then
                    Array.Clear(dataFromLine, 0, dataFromLine.Length - 1)
                End If

                ' The line array and field list are released before the next file is loaded.
                lineFields = Nothing
            End If
        Next

        LogFiles = Nothing
        dataFromLine = Nothing

        'Remove the downloaded IIS log files
        If Directory.Exists(IISLogFolderPath) Then
            ' The folder is deleted recursively, removing every downloaded log, including ones
            ' that failed to parse. This also happens when only a specific file was read.
            Directory.Delete(IISLogFolderPath, True)
        End If
        ' Exit Sub keeps the normal path from falling into the error handler below.
        Exit Sub

FinishThisTask:
        ' FileName is still empty when the failure comes before the first file is opened, so only
        ' the error text is logged. Otherwise the file name and the file counts are added.
        If String.IsNullOrEmpty(FileName) Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description)

        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description, ("IIS log File: " & FileName), "Total files: " & TotalCount & " , Current file count: " & ActualCount)
        End If
        ' Resume Next returns to the statement after the one that raised the error. A failing data
        ' line therefore continues with its own next statement, not with the next line.
        Resume Next
    End Sub

    ''' <summary>
    ''' Exposes the AuditTable field directly, so reads and writes go to the same DataTable.
    ''' </summary>
    Public Property UsageTable As DataTable
        Get
            Return AuditTable
        End Get
        Set(ByVal value As DataTable)
            AuditTable = value
        End Set
    End Property

    ''' <summary>
    ''' Writes usage rows for one web. Per-user hit data is read from the task's site-hits table,
    ''' and the matching rows in both usage tables are deleted. Then either one report row per user
    ''' or a single row with zero hits is saved. Site-level figures are repeated on every row and
    ''' recorded once per URL in the shared dictionaries.
    ''' </summary>
    Private Sub WriteSiteUsageInfo(ByVal site As SPWeb)
        Dim processedRows As Integer
        Dim TotalPages As Integer
        Dim TotalHits As Integer
        Dim subWebCount As Long
        Dim listItemCount As Double
        Dim storageMb As Double
        Dim siteSize As Decimal
        Dim roundedSize As Decimal
        Dim siteCollection As SPSite
        Dim siteUsage As SPSite.UsageInfo
        Dim emptySubWebCount As Long
        Dim emptyListItemCount As Double
        Dim emptyStorageMb As Double
        Dim emptySiteSize As Decimal
        Dim emptyRoundedSize As Decimal
        Dim emptySiteCollection As SPSite
        Dim emptySiteUsage As SPSite.UsageInfo

        Try
            processedRows = 0
            TotalPages = 0
            ' A Nothing site returns at once, leaving nothing to dispose.
            If site Is Nothing Then
                Exit Sub
            End If

            ' Webs rejected by IsValidUrl, checked with _includeHidden, write nothing but are
            ' still disposed below.
            If CommonFunctions2.IsValidUrl(site.Url, _includeHidden, False, Nothing) Then

                Dim rowMatcher As New ListRowMatcher()

                Dim IISLogDatas As DataRowCollection = Nothing

                Dim newDataTable As DataTable = New DataTable
                Try
                    Using PelveraCon As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                        Dim reltiveUrl As String = site.ServerRelativeUrl
                        ' Table names get the task's suffix from TaskTableName. The aliased
                        ' columns arrive in the order 0 User, 1 Total Hits, 2 Most Recent Day, 3
                        ' Most Recent Day Hits and 4 Total Page Views, and the index-based code
                        ' below relies on that order.
                        Using sqlcmd As SqlCommand = New SqlCommand(("Select [UserName] as [User], [ttotal] as [Total Hits], [rdate] as [Most Recent Day], [rdayhits] as [Most Recent Day Hits], [GetMethodCount] as [Total Page Views] from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where URL = @url or URL like @urlPrefix "), PelveraCon)
                            ' The trailing /% makes this a prefix match. The result holds rows for
                            ' this site and for every URL beneath it, one row per returned user.
                            sqlcmd.Parameters.AddWithValue("@url", reltiveUrl)
                            ' For "/sites/team/" or "/sites/team" the prefix is "/sites/team/%".
                            ' For the root "/" it becomes "/%", which matches every URL.
                            sqlcmd.Parameters.AddWithValue("@urlPrefix", reltiveUrl.TrimEnd("/"c) & "/%")
                            Using adpt As SqlDataAdapter = New SqlDataAdapter(sqlcmd)
                                adpt.Fill(newDataTable)
                            End Using
                        End Using
                        ' The deletes run after the select on the same connection, so this web's
                        ' usage rows are read only once; a later call covering the same URLs finds
                        ' none.
                        Using sqlcmd As SqlCommand = New SqlCommand(("Delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url = @url or url like @urlPrefix  "), PelveraCon)
                            sqlcmd.Parameters.AddWithValue("@url", reltiveUrl)
                            sqlcmd.Parameters.AddWithValue("@urlPrefix", reltiveUrl.TrimEnd("/"c) & "/%")
                            sqlcmd.ExecuteNonQuery()
                        End Using
                        Using sqlcmd As SqlCommand = New SqlCommand(("Delete from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url = @url or url like @urlPrefix  "), PelveraCon)
                            sqlcmd.Parameters.AddWithValue("@url", reltiveUrl)
                            sqlcmd.Parameters.AddWithValue("@urlPrefix", reltiveUrl.TrimEnd("/"c) & "/%")
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                Catch ex As Exception
                    ' If reading or deleting fails, the web is logged, disposed and skipped
                    ' without a report row.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "IISBased", (ex.Message & vbTab & site.Url))
                    site.Dispose()
                    Exit Sub
                End Try

                Dim statusShown As Boolean = False
                ' When the query returns rows, one report row per user is written. The ElseIf
                ' below is the exact opposite test, so it acts as the else.
                If newDataTable IsNot Nothing AndAlso newDataTable.Rows.Count > 0 Then
                    Dim columnCursor As New ListRowMatcher.ColumnCursor()
                    columnCursor.ParentMatcher = rowMatcher
                    ' Cancellation is checked once per web, before any row is written.
                    If IsCancellationRequested() Then
                        site.Dispose()
                        Exit Sub
                    End If
                    IISLogDatas = newDataTable.Rows
                    TotalHits = 0

                    ' The first pass sums Total Hits (column 1) and Total Page Views (column 4)
                    ' over all users, skipping empty cells. Two users with 10 and 5 hits give
                    ' TotalHits 15, which every row of this web then shows.
                    For Each usageRow As DataRow In IISLogDatas
                        rowMatcher.Row = usageRow
                        If rowMatcher.Row IsNot Nothing Then
                            For colIndex As Integer = 0 To newDataTable.Columns.Count - 1
                                If rowMatcher.Row(colIndex).ToString() <> "" Then
                                    If colIndex = 1 Then
                                        TotalHits = TotalHits + Integer.Parse(rowMatcher.Row(colIndex).ToString())
                                    End If
                                    If colIndex = 4 Then
                                        TotalPages = TotalPages + Integer.Parse(rowMatcher.Row(colIndex).ToString())
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' The second pass builds and saves one row per returned user.
                    For Each usageRow As DataRow In IISLogDatas
                        rowMatcher.Row = usageRow
                        Dim newRow As DataRow = Nothing
                        processedRows = processedRows + 1
                        Try
                            If rowMatcher.Row IsNot Nothing Then
                                newRow = _reportTable.NewRow()
                                newRow("web URL") = site.Url
                                newRow("web Title") = site.Title
                                ' The value CountSubWebs returns is lowered by one when positive
                                ' before it is shown. subWebCount and listItemCount are reset to 0
                                ' after use, so the next row starts from zero.
                                CountSubWebs(site, subWebCount)
                                If subWebCount > 0 Then
                                    subWebCount = subWebCount - 1
                                End If
                                newRow("Number of sub-webs") = subWebCount
                                ' Each dictionary keyed by site URL keeps the first value stored,
                                ' so repeated rows and repeated calls for the same URL never add a
                                ' duplicate key.
                                If Not _subWebCounts.ContainsKey(site.Url) Then
                                    _subWebCounts.Add(site.Url, subWebCount)
                                End If
                                newRow("Number of lists") = site.Lists.Count
                                If Not ListCounts.ContainsKey(site.Url) Then
                                    ListCounts.Add(site.Url, site.Lists.Count)
                                End If
                                listItemCount = 0
                                For Each list As SPList In site.Lists
                                    listItemCount = listItemCount + list.ItemCount
                                Next
                                newRow("Number of list items") = listItemCount
                                If Not ListItemCounts.ContainsKey(site.Url) Then
                                    ListItemCounts.Add(site.Url, CLng(listItemCount))
                                End If
                                listItemCount = 0
                                subWebCount = 0
                                ' A new SPSite is opened for the web's URL only to read Usage, and
                                ' it is disposed straight after.
                                siteCollection = New SPSite(site.Url)
                                siteSize = 0
                                siteSize = CalculateWebSize(site, False)
                                ' Size is rounded to two decimals with banker's rounding, so
                                ' 12.345 becomes 12.34 and 12.3456 becomes 12.35. When the size is
                                ' 0 or less, storageMb keeps its earlier value from this call,
                                ' which is 0 until a positive size has been seen.
                                If siteSize > 0 Then
                                    roundedSize = siteSize
                                    If roundedSize > 0 Then
                                        roundedSize = Decimal.Round(roundedSize, 2)
                                    End If
                                    storageMb = Convert.ToDouble(roundedSize)
                                End If
                                siteUsage = siteCollection.Usage
                                siteCollection.Dispose()
                                siteCollection = Nothing
                                newRow("Storage (MB)") = storageMb
                                siteSize = 0
                                newRow("Total Page Views") = TotalPages
                                If Not _pageViewCounts.ContainsKey(site.Url) Then
                                    _pageViewCounts.Add(site.Url, TotalPages)
                                End If
                                If Not StorageMbByUrl.ContainsKey(site.Url) Then
                                    StorageMbByUrl.Add(site.Url, storageMb)
                                End If
                                newRow("Created Date") = site.Created.Date
                                newRow("Modified Date") = site.LastItemModifiedDate.Date

                                ' Only query columns 0 and 1 are copied, because the loop stops at
                                ' column 2. Report positions 9 and 10 receive the user and that
                                ' user's total hits, and empty cells become empty strings.
                                Dim lastColumnIndex As Integer = newDataTable.Columns.Count - 1
                                columnCursor.ColumnIndex = 0
                                While columnCursor.ColumnIndex <= lastColumnIndex
                                    If columnCursor.ColumnIndex = 2 Then
                                        Exit While
                                    End If
                                    ' The user name in column 0 is added to VisitedUsers only when
                                    ' Exists, using the cursor's MatchesValue, finds no entry. The
                                    ' cursor's ParentMatcher and ColumnIndex must point at the
                                    ' current row and column 0 before this test.
                                    If columnCursor.ColumnIndex = 0 AndAlso Not VisitedUsers.Exists(AddressOf columnCursor.MatchesValue) Then
                                        VisitedUsers.Add(rowMatcher.Row(columnCursor.ColumnIndex).ToString())
                                    End If
                                    If rowMatcher.Row(columnCursor.ColumnIndex).ToString() <> "" Then
                                        newRow(9 + columnCursor.ColumnIndex) = rowMatcher.Row(columnCursor.ColumnIndex).ToString()
                                    Else
                                        newRow(9 + columnCursor.ColumnIndex) = ""
                                    End If
                                    columnCursor.ColumnIndex = columnCursor.ColumnIndex + 1
                                End While
                                ' Visited users is the number of rows the query returned for this
                                ' web and everything under it.
                                newRow("Number of visited users") = newDataTable.Rows.Count
                                If Not VisitorCounts.ContainsKey(site.Url) Then
                                    VisitorCounts.Add(site.Url, newDataTable.Rows.Count)
                                End If
                                newRow("Total Hits") = TotalHits
                                If Not TotalHitsByUrl.ContainsKey(site.Url) Then
                                    TotalHitsByUrl.Add(site.Url, TotalHits)
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure while building one row logs it, drops that row and closes
                            ' the SPSite if it is still open. The loop then moves on to the next
                            ' user.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "Data", (ex.Message & vbTab & site.Url))
                            newRow = Nothing
                            If siteCollection IsNot Nothing Then
                                siteCollection.Dispose()
                                siteCollection = Nothing
                            End If
                        End Try
                        ' Each row is saved through _reportAdapter as soon as it is built, and
                        ' then the table is cleared. Clearing after Update only removes the local
                        ' copy, so _reportTable never holds more than one pending row.
                        If newRow IsNot Nothing Then
                            _reportTable.Rows.Add(newRow)
                            newRow = Nothing
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        End If
                        ' Progress is reported once per web, after its first row.
                        If Not statusShown Then
                            ReportProgress("Retrieving details for '" & site.Title & "'", 0)
                            statusShown = True
                        End If
                    Next
                ElseIf newDataTable Is Nothing OrElse newDataTable.Rows.Count = 0 Then
                    ' A web with no usage rows still gets one row, with zero visitors and hits, an
                    ' empty user, and TotalPages, which is 0 here. Unlike the branch above, only
                    ' the sub-web, list, list-item and storage dictionaries are filled.
                    Dim emptyRow As DataRow = Nothing
                    emptyRow = _reportTable.NewRow()
                    emptyRow("web URL") = site.Url
                    emptyRow("web Title") = site.Title
                    CountSubWebs(site, emptySubWebCount)
                    If emptySubWebCount > 0 Then
                        emptySubWebCount = emptySubWebCount - 1
                    End If
                    emptyRow("Number of sub-webs") = emptySubWebCount
                    If Not _subWebCounts.ContainsKey(site.Url) Then
                        _subWebCounts.Add(site.Url, emptySubWebCount)
                    End If
                    emptyRow("Number of lists") = site.Lists.Count
                    If Not ListCounts.ContainsKey(site.Url) Then
                        ListCounts.Add(site.Url, site.Lists.Count)
                    End If
                    emptyListItemCount = 0
                    For Each list As SPList In site.Lists
                        emptyListItemCount = emptyListItemCount + list.ItemCount
                    Next
                    emptyRow("Number of list items") = emptyListItemCount
                    If Not ListItemCounts.ContainsKey(site.Url) Then
                        ListItemCounts.Add(site.Url, CLng(emptyListItemCount))
                    End If
                    emptyListItemCount = 0
                    emptySubWebCount = 0
                    emptySiteCollection = New SPSite(site.Url)
                    emptySiteSize = 0
                    emptySiteSize = CalculateWebSize(site, False)
                    ' Uses the same rounding as above; emptyStorageMb stays 0 when the size is not
                    ' positive.
                    If emptySiteSize > 0 Then
                        emptyRoundedSize = emptySiteSize
                        If emptyRoundedSize > 0 Then
                            emptyRoundedSize = Decimal.Round(emptyRoundedSize, 2)
                        End If
                        emptyStorageMb = Convert.ToDouble(emptyRoundedSize)
                    End If
                    emptySiteUsage = emptySiteCollection.Usage
                    emptySiteCollection.Dispose()
                    emptyRow("Storage (MB)") = emptyStorageMb
                    emptySiteSize = 0
                    emptyRow("Total Page Views") = TotalPages
                    If Not StorageMbByUrl.ContainsKey(site.Url) Then
                        StorageMbByUrl.Add(site.Url, emptyStorageMb)
                    End If
                    emptyRow("Created Date") = site.Created.Date
                    emptyRow("Modified Date") = site.LastItemModifiedDate.Date
                    emptyRow("Number of visited users") = 0
                    emptyRow("Total Hits") = 0
                    emptyRow("User") = ""
                    emptyRow("User Hits") = 0
                    _reportTable.Rows.Add(emptyRow)
                    emptyRow = Nothing
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If Not statusShown Then
                        ReportProgress("Retrieving details for '" & site.Title & "'", 0)
                        statusShown = True
                    End If
                End If
                IISLogDatas = Nothing
                newDataTable = Nothing
            End If
            ' Every path that received a web ends by disposing it, either here or in a catch, so
            ' callers must not use the SPWeb after this call. GC.Collect then runs once per web.
            site.Dispose()
            GC.Collect()
        Catch ex As Exception
            ' Any failure outside the per-row handler lands here, such as a non-numeric hits value
            ' in the first pass. It is logged and the web is disposed.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", (ex.Message & vbTab & site.Url))
            site.Dispose()
        End Try
    End Sub

End Class
