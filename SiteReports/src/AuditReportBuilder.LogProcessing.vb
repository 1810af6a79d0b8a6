' Turns IIS web-server log files into rows of a SharePoint list audit report. Log files are first
' cut into one file per #Fields header segment inside an IISLogFiles folder under the common
' application data path. CreateTempTablesAndLoadLogData then reads each file, maps the header's
' column names to positions, and hands every request line to WriteListVisitsToDb or
' WriteDeletedItemsToDb depending on _reportLabel. Both writers keep only requests under the
' current list's root folder, fill one row of _reportTable, push it through _reportAdapter and
' clear the table again. Date-window and header checks, workflow status matching and the status
' updater's start and cancel handlers complete the class, and most methods log failures to the
' shared error log and carry on rather than throw.
Imports System.IO
Imports System.Web
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI

Imports Pelvera.Office.Application.Logging
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Workflow

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "    Class Object Variable  "
    ''' <summary>
    ''' Set to True by OnProcessCancel when the user cancels data collection from the status
    ''' updater.
    ''' </summary>
    Private _cancelRequested As Boolean
#End Region

#Region "Get Count of Log File"
    ''' <summary>
    ''' Counts log records by reading them one at a time, stopping at the end of the log or as soon
    ''' as _keepProcessing turns False; on an error it logs and returns Nothing, which a Double
    ''' receives as 0.
    ''' </summary>
    Public Function CountLogLines() As Double
        On Error GoTo errHandler
        ' And evaluates both operands on every pass; each counted record is consumed from
        ' _logReader, so the reader is left at the end of the log or wherever processing was
        ' stopped.
        While (Not _logReader.AtEndOfLog) And _keepProcessing
            CountLogLines += 1
            _logReader.ReadLogRecord()
        End While
        Return CountLogLines
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetLogFileLinesCount()", Err.Number & vbTab & Err.Description & vbTab)
        Return Nothing
    End Function
#End Region

#Region "Get the Status of the workflow"
    ''' <summary>
    ''' Decides whether a workflow on a list item is in the requested state; on an error it logs and
    ''' returns Nothing, which reads as False.
    ''' </summary>
    Public Function WorkflowMatchesStatus(ByRef workflowStatus As SPWorkflowStatus, ByRef listItem As SPListItem, ByRef SPWoorkflowObj As SPWorkflow) As Boolean
        On Error GoTo errHandler
        Dim field As SPField
        Dim tempWorkflowStatus As SPWorkflowStatus
        WorkflowMatchesStatus = False
        ' Completed is judged from the workflow object itself rather than from any status column
        ' on the item.
        If (workflowStatus.ToString = SPWorkflowStatus.Completed.ToString) Then
            If (SPWoorkflowObj.IsCompleted = True) Then
                WorkflowMatchesStatus = True
            Else
                WorkflowMatchesStatus = False
            End If
        Else
            ' Only a WorkflowStatus-type column whose title equals the workflow's association
            ' name, ignoring case, is taken to hold this workflow's state; other columns are
            ' skipped.
            For Each field In listItem.Fields
                If field.Type.ToString = SPFieldType.WorkflowStatus.ToString And (field.Title.ToLower = SPWoorkflowObj.ParentAssociation.Name.ToLower) Then
                    ' The column stores the status as a number, so it is parsed as an integer and
                    ' cast to the enum before comparing.
                    tempWorkflowStatus = CInt(listItem(field.Id).ToString)
                    If workflowStatus.ToString = tempWorkflowStatus.ToString Then
                        WorkflowMatchesStatus = True
                        Exit For
                    Else
                        ' A requested retrying state also accepts its plain failure state, so
                        ' asking for FailedOnStartRetrying matches an item stored as FailedOnStart
                        ' or as FailedOnStartRetrying; the same widening applies to
                        ' ErrorOccurredRetrying.
                        If workflowStatus = SPWorkflowStatus.FailedOnStartRetrying Then
                            If tempWorkflowStatus = SPWorkflowStatus.FailedOnStart Then
                                WorkflowMatchesStatus = True
                                Exit For
                            End If

                            If tempWorkflowStatus = SPWorkflowStatus.FailedOnStartRetrying Then
                                WorkflowMatchesStatus = True
                                Exit For
                            End If
                        ElseIf workflowStatus = SPWorkflowStatus.ErrorOccurredRetrying Then
                            If tempWorkflowStatus = SPWorkflowStatus.ErrorOccurred Then
                                WorkflowMatchesStatus = True
                                Exit For
                            End If

                            If tempWorkflowStatus = SPWorkflowStatus.ErrorOccurredRetrying Then
                                WorkflowMatchesStatus = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return WorkflowMatchesStatus
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetWorkflowStatus()", Err.Number & vbTab & Err.Description & vbTab)
        Return Nothing
    End Function
#End Region

#Region "Status updater cancel Event"
    ''' <summary>
    ''' Handles a cancel request: it shows Canceling... with zero progress, records the request in
    ''' _cancelRequested and Common.IsCancelNeeded, and disables the cancel button so the request
    ''' cannot be repeated.
    ''' </summary>
    Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessCancelEventArgs)
        UpdateStatus("Canceling...", 0)
        _cancelRequested = True
        processStatusUpdater.CanCancel = False
        e.Cancel = False
        Common.IsCancelNeeded = True
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")
    End Sub
#End Region

#Region "Status updater start Event"
    ''' <summary>
    ''' Routes progress to the status updater for the whole run: it attaches before
    ''' GenerateListVisitsReport starts and detaches only after that call returns, because the
    ''' report is generated synchronously inside this handler.
    ''' </summary>
    Private Sub OnProcessStart(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessStartEventArgs)
        UniversalUpdater.Attach(processStatusUpdater, e.ProcessName)
        processStatusUpdater.CanCancel = True
        GenerateListVisitsReport()
        UniversalUpdater.Detach()
    End Sub
#End Region

#Region "Write List visits info into database"
    ''' <summary>
    ''' Turns one logged request into a row of the visits report, filling URLs, title, item ID,
    ''' action, user and visit date and time, and saves that row at once; with Resume Next, a
    ''' failing step is logged and the following statements still run.
    ''' </summary>
    Public Sub WriteListVisitsToDb(ByVal strQueryString As String, ByVal strUrl As String, ByVal strCurrentUserName As String, ByVal dtVisitedDate As Date, ByVal dtVisitedTime As Date)
        Dim itemId As Integer
        On Error GoTo errHandler
        ' Requests flagged by HasWarmupRequestForItem are skipped entirely and produce no row.
        If HasWarmupRequestForItem() = True Then
            Exit Sub
        End If
        ' The trailing slash on both sides keeps sibling lists apart: /Lists/Tasks2/x.aspx does
        ' not start with /Lists/Tasks/, so only requests under this list's own root folder are
        ' reported.
        If (HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strUrl, True))).ToString & "/").StartsWith(_list.RootFolder.ServerRelativeUrl & "/") Then
            Dim dataListReportRow As DataRow = _reportTable.NewRow

            Dim strVisitedUrl As String = "" 'for List Visits report

            dataListReportRow.Item("Web URL") = _web.Url
            dataListReportRow.Item("Web Title") = _web.Title
            dataListReportRow.Item("List Name") = _list.Title
            dataListReportRow.Item("Front-end Web Server") = Common.SharePointWebServerName

            Dim strItemTitle As String = ""
            Dim strActualItemUrl As String = ""
            Dim blnCheck As Boolean = False
            ' A query string starting with RootFolder= is a folder visit; one starting with View=
            ' or FolderCTID= is a view visit unless it also carries RootFolder=, in which case it
            ' is resolved as a folder too.
            If Not String.IsNullOrEmpty(strQueryString) Then
                'check for root folder 
                If (strQueryString.StartsWith("RootFolder=")) Then
                    ResolveFolderFromQuery(strQueryString, strActualItemUrl, strItemTitle, itemId)
                    blnCheck = True
                    'check for view 
                ElseIf (strQueryString.StartsWith("View=") Or strQueryString.StartsWith("FolderCTID=")) Then
                    If (strQueryString.Contains("RootFolder=")) Then
                        ResolveFolderFromQuery(strQueryString, strActualItemUrl, strItemTitle, itemId)
                    Else
                        ' The view GUID is cut out of the query:
                        ' FolderCTID=0x01&View=%7bAB12...%7d&Sort=1 first drops the part before
                        ' View=, then everything from the next &, then the five characters of
                        ' View=, then the encoded braces; %2d becomes a hyphen so the Guid
                        ' constructor can parse it.
                        Dim s As String = strQueryString
                        If strQueryString.StartsWith("FolderCTID=") AndAlso strQueryString.Contains("&View=") Then
                            s = strQueryString.Substring(strQueryString.IndexOf("&View=") + 1)
                        End If
                        If s.Contains("&") Then
                            s = s.Substring(0, s.IndexOf("&"))
                        End If
                        s = s.Substring(5)
                        s = s.Replace("%7b", "")
                        s = s.Replace("%7d", "")
                        s = s.Replace("%2d", "-")
                        Dim vid As Guid = New Guid(s)
                        Dim view As SPView = _list.Views.Item(vid)
                        If Not (view Is Nothing) Then
                            strActualItemUrl = view.Url
                        End If
                    End If
                    blnCheck = True
                End If
            End If

            ' Requests that matched neither the folder nor the view form are treated as item
            ' requests: without a query string the item is found from the URL path, otherwise from
            ' the ID carried in the query string, and URL and title are looked up only for a
            ' positive ID.
            If blnCheck = False Then
                If (String.IsNullOrEmpty(strQueryString)) Then
                    strActualItemUrl = GetListItemUrlFromUrl(HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strUrl, True))))
                    itemId = GetListItemId("", HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strUrl, True))))
                    strItemTitle = GetListItemTitleFromUrl(HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strUrl, True))))
                Else
                    itemId = GetListItemId(strQueryString, "")
                    If itemId > 0 Then
                        strActualItemUrl = GetListItemUrlById(strQueryString, itemId)
                        strItemTitle = GetListItemTitleById(strQueryString, itemId)
                    End If
                End If
            End If

            ' The visit URL recorded for the report is the decoded path, plus the decoded query
            ' string after a question mark when one exists.
            If String.IsNullOrEmpty(strQueryString) Then
                strVisitedUrl = HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strUrl, True)))
            Else
                strVisitedUrl = HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strUrl, True))) & "?" & HttpUtility.UrlDecode(CStr(CommonFunctions2.ReplaceDbNullValue(strQueryString, True)))
            End If

            ' The item URL chosen above is then overridden in order: AllItems.aspx without a query
            ' and any SortField= request take the path without its first character, and an empty
            ' result falls back to the raw path.
            If (String.IsNullOrEmpty(strQueryString) And strVisitedUrl.EndsWith("AllItems.aspx")) Then
                strActualItemUrl = Trim(strVisitedUrl.Substring(1))
            End If

            If (strQueryString.StartsWith("SortField=")) Then
                strActualItemUrl = Trim(strUrl.Substring(1))
            End If

            If String.IsNullOrEmpty(strActualItemUrl) Then
                strActualItemUrl = Trim(strUrl)
            End If

            Dim tmpAction As String = GetActionName(strVisitedUrl, strQueryString)

            ' The item URL is normalised to one form: a plus becomes a space, a leading slash is
            ' added unless the value is the <Item deleted> marker, and one trailing slash is
            ' removed, so lists/a/ becomes /lists/a.
            If Not (String.IsNullOrEmpty(Trim(strActualItemUrl))) Then
                strActualItemUrl = strActualItemUrl.Replace("+", " ")
                If (Not strActualItemUrl.StartsWith("/") And strActualItemUrl <> "<Item deleted>") Then
                    strActualItemUrl = "/" & strActualItemUrl
                End If
                If (strActualItemUrl.EndsWith("/")) Then strActualItemUrl = strActualItemUrl.Remove(strActualItemUrl.Length - 1)
                dataListReportRow.Item("Item URL") = Trim(strActualItemUrl)
            End If

            ' An empty or whitespace-only title is stored as <Blank>, so the Item Title column is
            ' always filled.
            If (String.IsNullOrEmpty(Trim(strItemTitle))) Then
                strItemTitle = "<Blank>"
            End If

            If Not (String.IsNullOrEmpty(Trim(strItemTitle))) Then
                dataListReportRow.Item("Item Title") = Trim(strItemTitle)
            End If

            ' The item ID is written only for a positive ID and a URL other than the <Item
            ' deleted> marker, so folder and view visits leave the column empty.
            If itemId > 0 Then
                If (strActualItemUrl <> "<Item deleted>") Then
                    dataListReportRow.Item("Item ID") = itemId
                End If
            End If

            If (strVisitedUrl.EndsWith("/")) Then
                strVisitedUrl = strVisitedUrl.Remove(strVisitedUrl.Length - 1)
            End If

            dataListReportRow.Item("Item Visit URL") = strVisitedUrl

            If Not (String.IsNullOrEmpty(tmpAction)) Then
                dataListReportRow.Item("Action") = tmpAction
            End If

            dataListReportRow.Item("Visited By") = CommonFunctions2.ReplaceDbNullValue(strCurrentUserName, False)
            dataListReportRow.Item("Visited Date") = dtVisitedDate.ToShortDateString()
            dataListReportRow.Item("Visited Time") = dtVisitedTime.ToLocalTime.ToLongTimeString()
            ' Each row is added, pushed to the database through _reportAdapter, and then cleared,
            ' so _reportTable holds no more than one pending row between calls and a row is never
            ' saved twice.
            _reportTable.Rows.Add(dataListReportRow)
            If Not dataListReportRow Is Nothing Then dataListReportRow = Nothing
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
        End If
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListVisitsInfoIntoDb()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub
#End Region

#Region "Write Last Deleted Items Information into database"
    ''' <summary>
    ''' Records a library item deletion found in a logged request's query string as one report row,
    ''' skipping requests that carry no owsfileref= parameter or no user.
    ''' </summary>
    Private Sub WriteDeletedItemsToDb(ByVal webApp As SPWebApplication, ByVal strDeletedBy As String, ByVal dtDeletedDate As Date, ByVal strQueryString As String, ByVal dtDeletedTime As Date)
        On Error GoTo errHandler
        Dim strUrl As String = Nothing
        If InStr(LCase(strQueryString), "owsfileref=") > 0 And Not IsNothing(strDeletedBy) Then
            Dim strNewUrl As String = strQueryString
            Dim strArr As String() = Split(strNewUrl, "&")
            Dim i As Integer
            ' Every query parameter is scanned, so the last owsfileref= wins; Mid from position 12
            ' drops the 11 characters of owsfileref= and keeps only the file reference.
            For i = 0 To UBound(strArr)
                If InStr(LCase(strArr(i)), "owsfileref=") > 0 Then
                    strUrl = Mid(strArr(i), 12)
                End If
            Next i
            strUrl = Microsoft.SharePoint.Utilities.SPEncode.UrlDecodeAsUrl(strUrl)
            Dim zoneToEnum As SPUrlZone = CommonFunctions.FindUrlZone(_siteUrl)

            ' The same trailing-slash comparison as for visits keeps deletions from other lists
            ' with a shared name prefix out of this list's report.
            If (strUrl & "/").StartsWith(_list.RootFolder.ServerRelativeUrl & "/") Then
                Dim strDeleteUrl As String
                strDeleteUrl = IIf(strUrl.StartsWith("/"), Mid(strUrl, 2), strUrl)
                If Not webApp Is Nothing Then
                    If strDeleteUrl.ToLower.StartsWith(webApp.GetResponseUri(zoneToEnum).ToString.ToLower) Then
                        strUrl = strDeleteUrl
                    Else
                        strUrl = webApp.GetResponseUri(zoneToEnum).ToString & strDeleteUrl
                    End If
                End If
                Dim dataListReportRow As DataRow = _reportTable.NewRow
                dataListReportRow.Item("Front-end Web Server") = Common.SharePointWebServerName
                dataListReportRow.Item("Item URL") = strUrl
                dataListReportRow.Item("Deleted By") = strDeletedBy
                ' Date and time come from separate log columns; the time is converted to local
                ' time before both are joined and passed to Common.FormatDateTime.
                Dim strDeletedDateTime As String = dtDeletedDate.ToShortDateString & " " & dtDeletedTime.ToLocalTime.ToShortTimeString
                dataListReportRow.Item("Deleted Date") = Common.FormatDateTime(strDeletedDateTime)
                _reportTable.Rows.Add(dataListReportRow)
                If Not dataListReportRow Is Nothing Then dataListReportRow = Nothing
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
            End If
        End If
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteLastDeleteditemsInformationIntoDb()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next
    End Sub
#End Region

#Region "For log file splitting and Entry processing "


    ''' <summary>
    ''' Decides whether a log file lies in the report window, comparing only the date part of its
    ''' UTC last-write time; any exception is logged and the file is treated as out of range.
    ''' </summary>
    Private Function NeedToProcessLogFile2(ByVal FilePath As String) As Boolean
        Dim blnFlag As Boolean = False
        Try

            If Common.ReportDaysOptionSelected Then

                ' The number of days is refreshed from the shared settings only when the range has
                ' changed and the range is not locked for this run.
                If Not _daysRangeLocked Then
                    If Common.IsReportDaysDateRangeChanged Then
                        _reportDays = Common.ReportDays
                    End If
                End If

                Dim dtLocalDateTime As Date = DateTime.UtcNow
                Dim dtCurrentdate As Date
                dtCurrentdate = dtLocalDateTime.Date
                Dim dtLastModifiedDate As Date = Directory.GetLastWriteTimeUtc(FilePath)
                ' In days mode the file counts when its age in whole days is below _reportDays:
                ' with _reportDays = 7, a file last written 6 days ago is taken and one written 7
                ' days ago is not.
                If dtCurrentdate.Subtract(dtLastModifiedDate.Date).Days < _reportDays Then
                    blnFlag = True
                End If
            Else
                ' In date-range mode both ends are inclusive, so files last written on the start
                ' or end date are included.
                If Directory.GetLastWriteTimeUtc(FilePath).Date >= Common.ReportStartDate And Directory.GetLastWriteTimeUtc(FilePath).Date <= Common.ReportEndDate Then
                    blnFlag = True
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "NeedToProcessLogFile()", Err.Number & vbTab & Err.Description)
        End Try
        Return blnFlag
    End Function

    ''' <summary>
    ''' Reports whether a log file holds more than one distinct #Fields header and so has to be
    ''' split into one file per header segment.
    ''' </summary>
    Private Function NeedToSplitLogFiles2(ByVal FilePath As String, ByVal webApp As SPWebApplication) As Boolean
        Dim arrFileContent() As String = New String() {} 'Stores the content of the file
        Dim arrLogFields() As String       'Stores Logfields
        Dim arrProcessedHeaders() As String = New String() {}   'Store Unique Log headers
        Dim blnSplitLogFile As Boolean = False 'Determines if the log file need to split or not
        Try
            ' FileShare.ReadWrite lets the file be read while the web server still has it open for
            ' writing.
            Dim logFileStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite) 'Filestream object to open log file in readonly mode 
            Dim logStreamReader As New StreamReader(logFileStream)      'Object for reading the file using Streamreader
            Dim count As Integer = 1
            While Not logStreamReader.EndOfStream                     'Adding the content of log file into Array variable
                Array.Resize(arrFileContent, count)                     'Increase the length of the array variable
                arrFileContent(count - 1) = logStreamReader.ReadLine
                count += 1
            End While

            logStreamReader.Close() 'Disposing all objects to release the file
            logFileStream.Close()
            logStreamReader = Nothing
            logFileStream = Nothing

            If Not arrFileContent Is Nothing And arrFileContent.Length > 0 Then 'Verifying the file is having log header 
                arrLogFields = Array.FindAll(arrFileContent, AddressOf HasFieldsHeader)

                ' Two or more header lines are not enough on their own: repeated identical headers
                ' leave the file unsplit, and only differing headers request a split.
                If arrLogFields.Length > 1 Then 'Checking whethere log file content is having two different log headers 
                    GetUniqueHeaderElements(arrLogFields, arrProcessedHeaders)
                    If arrProcessedHeaders.Length > 1 Then
                        blnSplitLogFile = True
                    Else
                        blnSplitLogFile = False
                    End If
                ElseIf arrLogFields.Length = 1 Then
                    blnSplitLogFile = False
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "NeedToSplitLogFiles()", Err.Number & vbTab & Err.Description)
        Finally
            arrFileContent = Nothing
            arrLogFields = Nothing
            arrProcessedHeaders = Nothing
        End Try
        Return blnSplitLogFile
    End Function

    ''' <summary>
    ''' Every file goes through header separation here, whether or not it holds more than one
    ''' header; the split results end up as separate files in the IISLogFiles folder.
    ''' </summary>
    Private Sub ProcessLogFile(ByVal FilePath As String, ByVal webApp As SPWebApplication)
        Dim strFilename As String = "" 'Stores the filename to get processed
        Dim blnSplitLogFiles As Boolean = False
        Try
            strFilename = Mid(FilePath, InStrRev(FilePath, "\") + 1)
            ReadAndSeparateLogEntries(FilePath, webApp)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessLogFileEntries()", Err.Number & vbTab & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts a log file into one output file per #Fields segment: for #Software, #Fields A, l1, l2,
    ''' #Fields B, l3 it writes [#Fields A, l1, l2] and then [#Fields B, l3], so each output file
    ''' starts with the header that describes its lines.
    ''' </summary>
    Private Sub ReadAndSeparateLogEntries(ByVal FilePath As String, ByVal webApp As SPWebApplication)
        Dim intTempCount As Integer = 0
        Dim intEachEntry As Integer = 0
        Dim intTotalEntries As Long = 0
        Dim intOutFileContent As Long = 0
        Dim intCurrentCounter As Long = 0
        Dim strTempLogFilename As String = "logfile"
        Dim strDestinationFilesFolder As String = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles") 'Stores the path where the split files will be created
        Dim arrContent() As String = New String() {} 'Stores content read from the log file
        Dim arrOutFileContent() As String = New String() {} 'Temp location which will store the split content after each processing
        Dim blnLogFieldsFound As Boolean = False
        Dim blnDataFound As Boolean = False
        Dim strFileName As String = "" 'Store the filename of the IISLog file
        On Error GoTo errHandler
        Dim logFileStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim logStreamReader As New StreamReader(logFileStream)
        If logStreamReader Is Nothing Then
            Exit Sub
        End If
        Dim count As Integer = 1
        While Not logStreamReader.EndOfStream 'Read the entire file
            Array.Resize(arrContent, count) 'Add the content of the file to array variable
            arrContent(count - 1) = logStreamReader.ReadLine
            count += 1
        End While
        logStreamReader.Close()
        logFileStream.Close()
        logStreamReader = Nothing
        logFileStream = Nothing
        ' An empty file leaves blnDataFound False and produces no output files.
        If Not arrContent Is Nothing And arrContent.Length > 0 Then
            blnDataFound = True 'Data exists in the file
        End If

        If blnDataFound = True Then 'Checks whether required data exists or not
            'Checking whether directory is existing or not
            If Not Directory.Exists(strDestinationFilesFolder) Then Directory.CreateDirectory(strDestinationFilesFolder)
            strFileName = Path.GetFileNameWithoutExtension(FilePath).Trim 'To get file name without \ and file extention
            intTotalEntries = arrContent.Length
            For Each strEachContent As String In arrContent
                intCurrentCounter += 1
                ' A new header closes the segment collected so far, writes it out, and starts the
                ' next segment from that header line.
                If strEachContent.StartsWith("#Fields") Then 'New part of log file starts with the fields header
                    If blnLogFieldsFound = True Then 'If it is not the 1st occurance
                        CopyLogFilesToSettings("", arrOutFileContent, True, strFileName)
                        ' Resetting the counter means the next Resize shrinks the buffer to one
                        ' slot, so the new segment starts with only its header.
                        Array.Clear(arrOutFileContent, 0, arrOutFileContent.Length - 1) 'Clear the temp variable content to start a new file on next iteration
                        intOutFileContent = 0
                    End If 'If blnLogFieldsFound = True Then

                    intOutFileContent += 1
                    blnLogFieldsFound = True
                    Array.Resize(arrOutFileContent, intOutFileContent) 'Increase the variable length
                    arrOutFileContent(intOutFileContent - 1) = strEachContent

                Else 'Part of existing file by verifying the line in log file content doesn’t starts with “#” and storing the entries in temporary variable until get a different header start with “#”
                    ' Lines before the first #Fields header are dropped, and other comment lines
                    ' starting with # are never copied into a segment.
                    If blnLogFieldsFound = True Then

                        If Not strEachContent.StartsWith("#") Then
                            intOutFileContent += 1
                            Array.Resize(arrOutFileContent, intOutFileContent) 'Increase the variable length
                            arrOutFileContent(intOutFileContent - 1) = strEachContent
                        End If

                        ' The final segment is written when the last line of the file is reached
                        ' here; a file whose last line is itself a #Fields header does not get
                        ' that header-only segment written.
                        If intTotalEntries = intCurrentCounter Then
                            CopyLogFilesToSettings("", arrOutFileContent, True, strFileName)
                        End If
                    End If 'If blnLogFieldsFound = True Then
                End If 'If strEachContent.StartsWith("#Fields") Then
            Next
        End If
        arrOutFileContent = Nothing
        'Resize temp content variable before exiting
        arrContent = Nothing
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ReadFileAndSeparateEntriesWRtoHeaders()", Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Predicate for Array.FindAll and Array.FindIndex that picks out #Fields: header lines.
    ''' </summary>
    Private Shared Function HasFieldsHeader(ByVal str As String) As Boolean
        Dim blnIsSame As Boolean
        If str.Length > 7 AndAlso str.StartsWith("#Fields:") Then
            blnIsSame = True
        Else
            blnIsSame = False
        End If
        Return blnIsSame
    End Function

    ''' <summary>
    ''' Writes a segment, or copies a whole file, to the first unused name of the form
    ''' &lt;mainlogfilename&gt;_fileN.log, counting N up from 1: if u_ex1_file1.log already exists
    ''' the data goes to u_ex1_file2.log, so earlier segments are never overwritten.
    ''' </summary>
    Private Sub CopyLogFilesToSettings(ByVal strFileName As String, Optional ByVal arrContent() As String = Nothing, Optional ByVal blnHeaderFlags As Boolean = False, Optional ByVal mainlogfilename As String = "")

        Dim intLogCounter As Integer = 0
        Dim strDestinationFileName As String = "" 'Stores the name of the files to be copied
        Dim strDestinationFilesFolder As String = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")

        On Error GoTo errHandler
        Do
            strDestinationFileName = Path.Combine(strDestinationFilesFolder, mainlogfilename & "_file" & intLogCounter + 1 & ".log") 'Mapping the filename with iteration counter
            If File.Exists(strDestinationFileName) Then
                intLogCounter += 1
            Else
                ' With blnHeaderFlags the lines in arrContent are written out; otherwise
                ' strFileName is copied as a whole file.
                If blnHeaderFlags = True Then 'Verifying whether need to write array variable content into file or copy the file
                    File.WriteAllLines(strDestinationFileName, arrContent) 'Write array content into File
                Else
                    File.Copy(strFileName, strDestinationFileName) 'Copying the files
                End If
                Exit Do 'Do loop required to to map the header with proper file later processing on that file
            End If
        Loop
        Exit Sub
errHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CopyLogFilesIntoPELMEDORSettingsDirectory()", Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Collects the distinct header lines by sorting and keeping each value that differs from its
    ''' predecessor: B, A, B sorts to A, B, B and yields A, B.
    ''' </summary>
    Private Sub GetUniqueHeaderElements(ByVal arrFileContent() As String, ByRef arrStoreUniqueHeaders() As String)
        Dim tempContentVar() As String
        Dim i As Integer = 0
        Dim m_intCounter As Integer
        Try
            ' The array is assigned by reference, so the sort also reorders the caller's array.
            tempContentVar = arrFileContent
            Array.Sort(tempContentVar) 'This sort will help in getting the unique arrays in a simple way
            For m_intCounter = 0 To tempContentVar.Length - 1
                If m_intCounter = 0 Then 'If the stratup of the loop
                    Array.Resize(arrStoreUniqueHeaders, i + 1) 'Increase the length of the array to add one more entry
                    arrStoreUniqueHeaders(0) = tempContentVar(0) 'Add the element to array variable
                    i += 1
                Else
                    If tempContentVar(m_intCounter - 1) <> tempContentVar(m_intCounter) Then 'Verify the log headers are not same at any iteration
                        Array.Resize(arrStoreUniqueHeaders, i + 1) 'If not increase the length of the array to add one more entry
                        arrStoreUniqueHeaders(i) = tempContentVar(m_intCounter) 'Add the element to array variable
                        i += 1
                    End If 'If tempContentVar(m_intCounter - 1) <> tempContentVar(m_intCounter) Then
                End If 'If m_intCounter = 0 Then
            Next 'for i = 0 To tempContentVar.Length - 1
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetUniqueHeaderArrayElements()", ex.Message)
        End Try
    End Sub
#End Region

#Region "Create temporary tables and load iis log file on to sql tables"

    ''' <summary>
    ''' This function reads the iis log files and loads their entries into the report table.
    ''' </summary>
    ''' <param name="IsSingleWebExists"></param>
    ''' <param name="webApp"></param>
    ''' <param name="filePath"></param>
    Public Sub CreateTempTablesAndLoadLogData(ByVal IsSingleWebExists As Boolean, Optional ByVal webApp As SPWebApplication = Nothing, Optional ByVal filePath As String = "")
        ' Each file is read from the split folder unless one file path is given; the whole folder
        ' is deleted once all files are processed.
        Dim strDestinationFilesFolder As String = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles") 'Store the path where log files are available 
        Dim ActiveFilePath As String = ""
        Dim arrFileNames() As String = New String() {} 'Stores filenames which are avaialbe in temp location for processing

        Dim arrFileLines() As String
        Dim arrLogFields() As String
        Dim intLogFieldsLength As Integer
        Dim strSplitFiles As String
        Dim strCurrentLogFileHeaders As String
        Dim strFileNameWithHeaders As String
        'Get the date column position
        Dim intDateIndex As Integer
        Dim intTimeIndex As Integer
        Dim intDeletedByIndex As Integer
        Dim intQueryColumnIndex As Integer
        Dim intUsernameColumnIndex As Integer
        Dim hadError As Boolean = False

        On Error GoTo errHandler
        ' Single-site mode reads only the given file; otherwise every file in the split folder is
        ' read, and a missing folder leaves the list empty.
        If IsSingleWebExists Then 'Verify whether call is single site or All sites and get the filesnames which needs to process
            Array.Resize(arrFileNames, 1)
            arrFileNames(0) = filePath
        Else
            If Directory.Exists(strDestinationFilesFolder) Then arrFileNames = Directory.GetFiles(strDestinationFilesFolder)
        End If

        Dim interror_handel As Integer = 0
        Dim intIISLogFilesCount As Integer = arrFileNames.Length
        Dim intFileCounter As Integer = 0
        For Each strFileName As String In arrFileNames
            ActiveFilePath = ""
            ActiveFilePath = strFileName
            intFileCounter += 1
            interror_handel = (CInt(intFileCounter * 100) / intIISLogFilesCount)

            hadError = False
            arrFileLines = IO.File.ReadAllLines(strFileName)
            ' Column positions are taken from the first #Fields: header in the file, with the
            ' column names separated by single spaces.
            Dim intFieldIndex As Integer = Array.FindIndex(arrFileLines, 0, arrFileLines.Length, AddressOf HasFieldsHeader)
            strFileNameWithHeaders = Trim(arrFileLines(intFieldIndex).Replace("#Fields:", ""))
            intLogFieldsLength = 0
            strSplitFiles = ""
            strCurrentLogFileHeaders = ""
            arrLogFields = strFileNameWithHeaders.Split(" "c)
            intLogFieldsLength = arrLogFields.Length
            intDateIndex = 0
            intTimeIndex = 0
            intDeletedByIndex = 0
            intQueryColumnIndex = 0
            intUsernameColumnIndex = 0
            ' A column missing from the header is marked -1 so its value is left empty for every
            ' line, while date and time default to position 0.
            If Not (String.IsNullOrEmpty(strFileNameWithHeaders)) Then
                If Not (strFileNameWithHeaders.Contains("cs-uri-stem")) Then
                    intDeletedByIndex = -1
                End If
                If Not (strFileNameWithHeaders.Contains("cs-uri-query")) Then
                    intQueryColumnIndex = -1
                End If
                If Not (strFileNameWithHeaders.Contains("cs-username")) Then
                    intUsernameColumnIndex = -1
                End If
            End If
            For intLogFieldCounter As Integer = 0 To arrLogFields.Length - 1
                If arrLogFields(intLogFieldCounter) = "date" Then
                    intDateIndex = intLogFieldCounter
                ElseIf arrLogFields(intLogFieldCounter) = "time" Then
                    intTimeIndex = intLogFieldCounter
                ElseIf arrLogFields(intLogFieldCounter) = "cs-uri-stem" Then
                    intDeletedByIndex = intLogFieldCounter
                ElseIf arrLogFields(intLogFieldCounter) = "cs-uri-query" Then
                    intQueryColumnIndex = intLogFieldCounter
                ElseIf arrLogFields(intLogFieldCounter) = "cs-username" Then
                    intUsernameColumnIndex = intLogFieldCounter
                End If
            Next
            ' hadError was reset for this file, so it is True here only if reading the file or its
            ' header raised an error; in that case every line of the file is skipped.
            Dim headerFailed As Boolean = hadError
            ' Parsing starts at index 1, so the first line is never treated as data, and blank
            ' lines and lines starting with # are skipped.
            For intEntryCounter As Integer = 1 To arrFileLines.Length - 1
                If Not headerFailed AndAlso Not (String.IsNullOrEmpty(Trim(arrFileLines(intEntryCounter)))) Then
                    If Not (arrFileLines(intEntryCounter).StartsWith("#")) Then
                        Dim strVisitedUrl As String = ""
                        Dim strQueryString As String = ""
                        Dim strUserName As String = ""
                        Dim dtVisitedDate As Date
                        Dim dtVisitedTime As Date
                        ' The error handler sets hadError and resumes at the next line, so a
                        ' failure while picking any column of this line ends in Continue For and
                        ' the line is dropped.
                        hadError = False
                        dtVisitedDate = arrFileLines(intEntryCounter).Split(" "c).GetValue(intDateIndex)
                        dtVisitedTime = arrFileLines(intEntryCounter).Split(" "c).GetValue(intTimeIndex)
                        If intDeletedByIndex <> -1 Then strVisitedUrl = arrFileLines(intEntryCounter).Split(" "c).GetValue(intDeletedByIndex)
                        If intQueryColumnIndex <> -1 Then strQueryString = arrFileLines(intEntryCounter).Split(" "c).GetValue(intQueryColumnIndex)
                        If intUsernameColumnIndex <> -1 Then strUserName = arrFileLines(intEntryCounter).Split(" "c).GetValue(intUsernameColumnIndex)
                        If hadError Then Continue For
                        Select Case _reportLabel
                            ' Visits are recorded only for logged-in users; an empty user or the -
                            ' that IIS logs for anonymous requests is skipped.
                            Case "List Visits"
                                If Not (String.IsNullOrEmpty(strUserName)) Then
                                    If (strUserName <> "-") Then
                                        WriteListVisitsToDb(strQueryString, strVisitedUrl, strUserName, dtVisitedDate, dtVisitedTime)
                                    End If
                                End If
                            ' Every line is handed on for deletions, because the owsfileref= and
                            ' list checks are done inside WriteDeletedItemsToDb.
                            Case "Last Deleted Items (Library only)"
                                WriteDeletedItemsToDb(webApp, strUserName, dtVisitedDate, strQueryString, dtVisitedTime)
                        End Select

                    End If
                End If
            Next

            If (arrFileLines.Length > 0) Then
                Array.Clear(arrFileLines, 0, arrFileLines.Length - 1)
            End If
            arrLogFields = Nothing 'Remove header content read from temp path
        Next
        arrFileNames = Nothing
        arrFileLines = Nothing
        'Deleting the settings files if exists
        If Directory.Exists(strDestinationFilesFolder) Then Directory.Delete(strDestinationFilesFolder, True)
        Exit Sub
' Errors are logged with the current file and its position in the file list when a file is being
' read, then flagged in hadError so the loops above can skip the affected line or file before
' Resume Next continues.
errHandler:
        If String.IsNullOrEmpty(ActiveFilePath) Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description)
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description, "IIS log File: " & ActiveFilePath, "Total files: " & intIISLogFilesCount & " , Current file count: " & intFileCounter)
        End If
        hadError = True
        Resume Next
    End Sub
#End Region

End Class
