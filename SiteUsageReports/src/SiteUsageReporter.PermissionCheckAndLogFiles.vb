' Checks whether the running account has the SharePoint rights each report needs, and records any
' shortfall in the log and in a database table. It also counts webs and prepares IIS log files for
' loading. The log path runs as follows. NeedToProcessLogFile filters files by date.
' NeedToSplitLogFiles detects files holding more than one distinct #Fields header.
' ProcessLogFileEntries and ReadFileAndSeparateEntriesWRtoHeaders cut such files into numbered
' files through CopyLogFilesIntoSettingsDirectory. CreateSQLTemporaryTablesAndLoadIISLogData2 then
' parses either one file or every split file and deletes the IISLogFiles folder. That folder path,
' _reportName, _isScheduledTask and _reportDays are the state these methods share.
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI

#Region "--------------- BLL.Site -----------------"
Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Sets both the instance flag _isCanceled and the shared Common.IsCancelNeeded, so code
    ''' checking either flag sees the cancel. It also turns CanCancel off so a second cancel request
    ''' cannot be raised while stopping.
    ''' </summary>
    Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles ProcessStatus.ProcessCancel
        UpdateProgressStatus2("Canceling...", 0)
        _isCanceled = True
        ProcessStatus.CanCancel = False
        e.Cancel = False
        Common.IsCancelNeeded = True
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")
    End Sub

    ''' <summary>
    ''' Runs the whole data collection synchronously between Attach and Detach. CanCancel is
    ''' switched on before collection starts so the user can stop it, and OnProcessCancel switches
    ''' it off again.
    ''' </summary>
    Private Sub OnProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles ProcessStatus.ProcessStart
        UniversalUpdater.Attach(ProcessStatus, e.ProcessName)
        ProcessStatus.CanCancel = True
        CollectSiteReportData2()
        UniversalUpdater.Detach()
    End Sub

    ''' <summary>
    ''' Checks sufficient permissions are available at web application level
    ''' </summary>
    ''' <param name="oSPWeb">Current SPWeb object</param>
    Public Sub CheckSitePermission2(ByVal oSPWeb As SPWeb)
        ' With On Error GoTo and Resume Next, a failing statement is logged together with the
        ' web's URL, and execution carries on with the statement after it.
        On Error GoTo ErrHandler
        Dim sPermissions As String = ""
        ' The required rights depend on the report name. A report not named in any Case leaves
        ' sPermissions empty, and nothing is recorded. Within a group, every failed check assigns
        ' the same full list of the group's rights, so the message lists all of them, not only the
        ' missing one. Example: in the second group, lacking only ViewPages still yields "- Browse
        ' Directories" and "- View Pages".
        Select Case _reportName
            Case "Site People and Groups", "Site Permissions", "Web Pages", "Web Parts", "Site Summary", "Invited Users - Feature Status"
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site"
                End If
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site"
                End If
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.ManageWeb) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site"
                End If
            Case "Content Alerts", "Site Settings", "List Templates", "Site Content Types", "Site Security", "Site Permission Levels", "Recycle Bin Summary", "Site Columns"
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages"
                End If
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages"
                End If
            ' Usage and audit reports add a fourth check, ViewUsageData, on top of the three used
            ' by the first group.
            Case "Site Features", "Page Hits", "Site Visitors", "Site Hits Summary", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Changes", "Audit Permissions Changed", "Audit Permission Changes", "Audit Permission Inheritance Changed", "Audit Permission Level Changes", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage"
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site" + Microsoft.VisualBasic.vbNewLine + "- View Usage Data"
                End If
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site" + Microsoft.VisualBasic.vbNewLine + "- View Usage Data"
                End If
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.ManageWeb) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site" + Microsoft.VisualBasic.vbNewLine + "- View Usage Data"
                End If
                If oSPWeb.DoesUserHavePermissions(SPBasePermissions.ViewUsageData) = False Then
                    sPermissions = "- Browse Directories" + Microsoft.VisualBasic.vbNewLine + "- View Pages" + Microsoft.VisualBasic.vbNewLine + "- Manage Web Site" + Microsoft.VisualBasic.vbNewLine + "- View Usage Data"
                End If
        End Select
        ' Any shortfall is written to the error log, raises the global Common.GUserPermissionError
        ' flag, and appends one row to UserPermErrorTable.
        If Not sPermissions = "" Then
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(sPermissions, "", "")
            Common.GUserPermissionError = True
            ' The SELECT * query gives SqlCommandBuilder the table's schema to derive the INSERT
            ' from. Fill loads the existing rows so that NewRow has the table's columns. Those
            ' loaded rows are Unchanged, so Update sends only the one added row as an INSERT.
            Dim sqlDAUserPermError As New SqlDataAdapter("SELECT * FROM UserPermErrorTable", _dbConnection)
            If Not sqlDAUserPermError Is Nothing Then
                Dim sqlCBUserPermError As New SqlCommandBuilder(sqlDAUserPermError)
                sqlDAUserPermError.InsertCommand = sqlCBUserPermError.GetInsertCommand
                Dim dtUserPermError As New DataTable
                sqlDAUserPermError.Fill(dtUserPermError)
                If Not dtUserPermError Is Nothing Then
                    Dim drRowUserPermError As DataRow = dtUserPermError.NewRow
                    ' These column names, spaces included, must match UserPermErrorTable exactly,
                    ' or the assignment raises an error that the handler logs before moving on.
                    drRowUserPermError("Web Application") = oSPWeb.Site.WebApplication.Name
                    drRowUserPermError("Web URL") = oSPWeb.Url
                    drRowUserPermError("Resolution") = "Ensure '" & System.Environment.UserDomainName & "\" & System.Environment.UserName & "' has the following rights at web application level:" + Microsoft.VisualBasic.vbNewLine + sPermissions
                    dtUserPermError.Rows.Add(drRowUserPermError)
                    If Not drRowUserPermError Is Nothing Then
                        drRowUserPermError = Nothing
                    End If
                    sqlDAUserPermError.Update(dtUserPermError)
                    dtUserPermError.Dispose()
                    dtUserPermError = Nothing
                End If
                If Not sqlCBUserPermError Is Nothing Then
                    sqlCBUserPermError.Dispose()
                    sqlCBUserPermError = Nothing
                End If
                sqlDAUserPermError.Dispose()
                sqlDAUserPermError = Nothing
            End If
            ' The extra log entry with the URL is written only in a scheduled task.
            If _isScheduledTask Then
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CheckSitePermission()", "Ensure '" & System.Environment.UserDomainName & "\" & System.Environment.UserName & "' has the following rights at web application level:" + Microsoft.VisualBasic.vbNewLine + sPermissions + "(URL-" & oSPWeb.Url & ")")
            End If
        End If
        ' Closes and disposes the SPWeb passed in, so callers must not use that object after this
        ' call. Setting it to Nothing clears only the local ByVal copy.
        If Not oSPWeb Is Nothing Then
            oSPWeb.Close()
            oSPWeb.Dispose()
            oSPWeb = Nothing
        End If
        GC.Collect()
        Exit Sub
ErrHandler:
        ' Logs the error number and description, tab-separated, with the URL of the web being
        ' checked; Resume Next then continues after the failing line.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CheckSitePermission()", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
        Resume Next
    End Sub 'CheckPermission

    ''' <summary>
    ''' Calculates the total webs count in the web application
    ''' </summary>
    ''' <param name="oWebApp">Current SPWebApplication object</param>
    ''' <returns>total webs count</returns>
    Public Function CountWebs(ByVal oWebApp As SPWebApplication) As Object
        ' Each SPSite yielded by the enumeration is disposed once its AllWebs count has been
        ' added. Example: two site collections holding 3 and 5 webs return 8. The result is an
        ' Integer returned through an Object.
        On Error GoTo ErrHandler
        Dim oSites As SPSiteCollection = oWebApp.Sites
        Dim iWebsCount As Integer = 0
        For Each oSPSite As SPSite In oSites
            iWebsCount += oSPSite.AllWebs.Count
            oSPSite.Dispose()
        Next
        oSites = Nothing
        CountWebs = iWebsCount
        Exit Function
ErrHandler:
        Resume Next
    End Function 'CountWebs
    ''' <summary>
    ''' Returns web template name for the given SPWeb 
    ''' </summary>
    ''' <param name="oSPWeb">SPWeb object for which the web template need to be returned</param>
    ''' <returns>Web Template Name</returns>
    Private Function GetWebTemplateName(ByVal oSPWeb As SPWeb) As String
        ' Templates are read for LCID 1033. An empty string is returned when no template name
        ' equals the web's WebTemplate and Configuration value ("NAME#config").
        Dim oSiteWebTemplates As SPWebTemplateCollection = oSPWeb.Site.GetWebTemplates(1033)
        Dim ssiteTemplateName As String = ""
        For Each oSPWebTemp As SPWebTemplate In oSiteWebTemplates
            ' The key is built from the web's template and configuration joined by "#". Example:
            ' WebTemplate STS with Configuration 0 becomes "STS#0", which must equal a template
            ' name exactly to be returned.
            If oSPWeb.WebTemplate.ToString & "#" & oSPWeb.Configuration.ToString = oSPWebTemp.Name Then
                ssiteTemplateName = oSPWebTemp.Name
            End If
        Next
        oSiteWebTemplates = Nothing
        Return ssiteTemplateName
    End Function 'GetWebTemplateName

    ''' <summary>
    ''' These accessor pairs expose _emptyLogFolders and _hasMissingPaths. The getter returns the
    ''' same ArrayList reference the class holds, so callers that change the list change the class's
    ''' list.
    ''' </summary>
    Public Function GetEmptyLogFolders() As System.Collections.ArrayList
        Return _emptyLogFolders
    End Function

    Public Sub SetEmptyLogFolders(ByVal value As System.Collections.ArrayList)
        _emptyLogFolders = value
    End Sub

    Public Function GetHasMissingPaths() As Boolean
        Return _hasMissingPaths
    End Function

    Public Sub SetHasMissingPaths(ByVal value As Boolean)
        _hasMissingPaths = value
    End Sub

    ''' <summary>
    ''' Need to process a log file or not
    ''' </summary>
    ''' <param name="sFilePath">log file path</param>
    ''' <returns>Boolean (true or false)</returns>
    Private Function NeedToProcessLogFile(ByVal sFilePath As String) As Boolean
        ' Starts as False, so a file whose timestamp cannot be read, or any other exception,
        ' excludes the file from processing.
        Dim bNeedToProcessLogFile As Boolean = False
        Try
            ' There are two modes: a sliding window of _reportDays days ending today, or a fixed
            ' start and end date.
            If Common.ReportDaysOptionSelected Then
                'If ReportDays option selected then calculate dates
                If _isScheduledTask = False AndAlso Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
                'Current Date
                Dim dateCurrent As DateTime = DateTime.UtcNow.Date 'Current Date
                'Log file created date
                Dim dtFileCreatedDate As DateTime = Directory.GetLastWriteTimeUtc(sFilePath)
                'Check whether log file is having date between the iteration range
                If (dateCurrent.Subtract(dtFileCreatedDate.Date)).Days < _reportDays Then
                    bNeedToProcessLogFile = True
                End If
            Else
                ' Both ends are inclusive. And evaluates both comparisons, so the timestamp is
                ' read twice.
                If (Directory.GetLastWriteTimeUtc(sFilePath).Date >= Common.ReportStartDate) And (Directory.GetLastWriteTimeUtc(sFilePath).Date <= Common.ReportEndDate) Then
                    bNeedToProcessLogFile = True
                End If
            End If

        Catch objException As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "NeedToProcessLogFile()", Err.Number & vbTab & Err.Description)
        End Try
        Return bNeedToProcessLogFile
    End Function 'NeedToProcessLogFile
    ''' <summary>
    ''' Checks whether the log file need to be separated into multiple log files
    ''' </summary>
    ''' <param name="sFilePath">log file path</param>
    ''' <returns>boolean (True or False)</returns>
    Private Function NeedToSplitLogFiles(ByVal sFilePath As String, ByVal oWebApp As SPWebApplication) As Boolean
        Dim arrLogFileContent As String() = New String() {}
        Dim arrHeader As String()
        Dim arrUniqueHeaders As String() = New String() {}
        Dim bNeedToSplitLogFiles As Boolean = False
        Try
            ' The whole file is read into memory, one array element per line.
            arrLogFileContent = File.ReadAllLines(sFilePath)
            'Checking number file entries
            If Not arrLogFileContent Is Nothing And arrLogFileContent.Length > 0 Then
                'Extract all headers
                arrHeader = [Array].FindAll(arrLogFileContent, AddressOf IsFieldsHeaderLine)
                ' Splitting is needed only when at least two different header texts exist.
                ' Example: three identical headers reduce to one unique header, so the result is
                ' False. A second header with an added field gives two unique headers, so the
                ' result is True. No header at all also leaves False.
                If arrHeader.Length > 1 Then
                    'Get unique headers 
                    GetUniqueHeaderArrayElements(arrHeader, arrUniqueHeaders)
                    If arrUniqueHeaders.Length > 1 Then
                        bNeedToSplitLogFiles = True
                    Else
                        bNeedToSplitLogFiles = False
                    End If
                ElseIf arrHeader.Length = 1 Then
                    bNeedToSplitLogFiles = False
                End If
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "NeedToSplitLogFiles()", Err.Number & vbTab & Err.Description)
        Finally
            arrLogFileContent = Nothing
            arrHeader = Nothing
            arrUniqueHeaders = Nothing
        End Try
        Return bNeedToSplitLogFiles
    End Function 'NeedToSplitLogFiles
    ''' <summary>
    ''' Process the logfile entries and separate multifieldheaders to different temporary log files
    ''' </summary>
    ''' <param name="sFilePath">current log file path</param>
    Private Sub ProcessLogFileEntries(ByVal sFilePath As String, ByVal oWebApp As SPWebApplication)
        Dim sFileName As String = ""
        Dim bHeaderFound As Boolean = False
        Try
            sFileName = Mid$(sFilePath, InStrRev(sFilePath, "\") + 1)
            ' All the splitting is delegated. This Catch logs only exceptions that escape the
            ' callee's own On Error handler.
            ReadFileAndSeparateEntriesWRtoHeaders(sFilePath, oWebApp)
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ProcessLogFileEntries()", Err.Number & vbTab & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Reads and separate the log files based on header
    ''' </summary>
    ''' <param name="sPath">current log file path</param>
    ''' <remarks>It generates multiple temporary log files by copying entries from header to before header</remarks>
    Private Sub ReadFileAndSeparateEntriesWRtoHeaders(ByVal sPath As String, ByVal oWebApp As SPWebApplication)
        Dim sTempLogFilesPath As String
        Dim iFileCount As Integer = 0
        Dim sTempFileName As String
        Dim iNumberOfEntries As Long
        Dim iProcessedEntries As Integer
        Dim bHeader As Boolean = False
        Dim bHaveData As Boolean = False
        Dim sOrginalFileName As String
        iNumberOfEntries = 0
        iProcessedEntries = 0
        Dim lnHeaderCount, lnLineCount As Long
        sTempFileName = "logfile"
        ' This folder path must match the one used by CopyLogFilesIntoSettingsDirectory and
        ' CreateSQLTemporaryTablesAndLoadIISLogData2, since the split files are written and read
        ' there.
        sTempLogFilesPath = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")
        Dim arrLogFileContent As String() = New String() {}
        Dim arrHeader As String() = New String() {}
        bHeader = False
        bHaveData = False
        sOrginalFileName = ""

        'read the file
        On Error GoTo ErrHandler
        arrLogFileContent = File.ReadAllLines(sPath)
        If Not arrLogFileContent Is Nothing And arrLogFileContent.Length > 0 Then
            bHaveData = True
        End If
        If bHaveData Then
            If Not Directory.Exists(sTempLogFilesPath) Then
                Directory.CreateDirectory(sTempLogFilesPath)
            End If
            ' The original name without extension becomes the prefix of each split file. Example:
            ' "web01.log" produces "web01_file1.log", "web01_file2.log" and so on.
            sOrginalFileName = Path.GetFileNameWithoutExtension(sPath).Trim
            iNumberOfEntries = arrLogFileContent.Length
            Dim sLogLine As String
            lnHeaderCount = 0
            lnLineCount = 0
            ' arrHeader collects the current block: its #Fields line, then the data lines that
            ' follow it. Other # directive lines are dropped, and lines before the first #Fields
            ' line are ignored because bHeader is still False.
            For Each sLogLine In arrLogFileContent
                lnLineCount = lnLineCount + 1
                If sLogLine.StartsWith("#Fields") Then
                    ' A new #Fields line after an earlier block first writes that block out to the
                    ' next free numbered file and resets the count.
                    If bHeader Then
                        CopyLogFilesIntoSettingsDirectory("", arrHeader, True, sOrginalFileName)
                        'Clear the array
                        [Array].Clear(arrHeader, 0, arrHeader.Length - 1)
                        lnHeaderCount = 0
                    End If
                    lnHeaderCount = lnHeaderCount + 1
                    bHeader = True
                    ' After a flush the count restarts at 1, so ReDim Preserve shrinks arrHeader
                    ' to one element. This drops the previous block's lines before the new header
                    ' overwrites index 0.
                    ReDim Preserve arrHeader(CType(lnHeaderCount - 1, Integer))
                    arrHeader(CType(lnHeaderCount - 1, Integer)) = sLogLine
                Else
                    If bHeader Then
                        If Not sLogLine.StartsWith("#") Then
                            lnHeaderCount = lnHeaderCount + 1
                            ReDim Preserve arrHeader(CType(lnHeaderCount - 1, Integer))
                            arrHeader(CType(lnHeaderCount - 1, Integer)) = sLogLine
                        End If
                        'To copy the last few entries
                        If iNumberOfEntries = lnLineCount Then
                            CopyLogFilesIntoSettingsDirectory("", arrHeader, True, sOrginalFileName)
                        End If
                    End If
                End If
            Next
        End If
        arrHeader = Nothing
        arrLogFileContent = Nothing
        Exit Sub
ErrHandler:
        ' Logs only the description, and Resume Next continues the scan with the following
        ' statement.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ReadFileAndSeparateEntriesWRtoHeaders()", Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Checks if line starts with "#Fields:"
    ''' </summary>
    ''' <param name="sLine">Line to be checked</param>
    ''' <returns>True if the line starts with "#Fields:", otherwise False</returns>
    Private Shared Function IsFieldsHeaderLine(ByVal sLine As String) As Boolean
        ' Declared Shared with the Predicate shape so AddressOf can pass it to Array.FindAll and
        ' Array.FindIndex.
        If sLine.Length > 7 AndAlso sLine.StartsWith("#Fields:") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies input log file into PELMEDOR settings directory
    ''' </summary>
    ''' <param name="sPath">Path from the input file to be copied</param>
    ''' <param name="arrContent">Array of strings having content for the generated file</param>
    ''' <param name="bContent">True if content needs to be generated else need to copy the existing file </param>
    ''' <remarks>The input log file will be copied and saved into PELMEDOR settings directory</remarks>
    Private Sub CopyLogFilesIntoSettingsDirectory(ByVal sPath As String, Optional ByVal arrContent As String() = Nothing, Optional ByVal bContent As Boolean = False, Optional ByVal sFileName As String = "")
        Dim sTempLogFilesPath As String
        Dim i As Integer = 0
        Dim sFilePath As String = ""
        ' This folder is expected to exist already; ReadFileAndSeparateEntriesWRtoHeaders creates
        ' it before its first call here.
        sTempLogFilesPath = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")
        On Error GoTo ErrHandler
        ' Probes _file1, _file2 and so on until a name is free, then writes there and leaves.
        ' Numbering therefore continues across calls, and successive blocks do not overwrite each
        ' other. Example: when _file1 and _file2 already exist, the data goes to _file3. The loop
        ' ends only through Exit Sub.
        Do
            sFilePath = Path.Combine(sTempLogFilesPath, sFileName & "_file" & (i + 1) & ".log")
            If File.Exists(sFilePath) Then
                i += 1
            Else
                ' With bContent True the given lines are written as a new file; otherwise the file
                ' at sPath is copied unchanged.
                If bContent Then
                    File.WriteAllLines(sFilePath, arrContent)
                Else
                    File.Copy(sPath, sFilePath)
                End If
                Exit Sub
            End If
        Loop
        Exit Sub
ErrHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CopyLogFilesIntoPELMEDORSettingsDirectory()", Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Gets unique array elements from the input list having repeated elements
    ''' </summary>
    ''' <param name="arrList">Array containing repeated array elements</param>
    ''' <param name="arrListUnique">Array with unique array elements from the input list</param>
    Private Sub GetUniqueHeaderArrayElements(ByVal arrList As String(), ByRef arrListUnique As String())
        Dim kount As Integer = 0
        Dim loopvar As Integer
        Dim aList() As String
        Try
            ' aList and arrList refer to the same array, so the sort reorders the caller's array
            ' in place. Sorting places equal headers next to each other, which lets a single
            ' comparison with the previous element detect repeats. Example: {B, A, B} sorts to {A,
            ' B, B} and yields {A, B}. An empty input leaves arrListUnique as it was.
            aList = arrList
            Array.Sort(aList)
            For loopvar = 0 To aList.Length - 1
                'for the first iteration need to add the first array element into the final unique array
                If loopvar = 0 Then
                    ReDim Preserve arrListUnique(kount)
                    arrListUnique(0) = aList(0)
                    kount += 1
                Else
                    'compare the previous unique array element with current array element
                    If (aList((loopvar - 1)) <> aList((loopvar))) Then
                        'Add the current array element into the unique array element if array element is not repeated
                        ReDim Preserve arrListUnique(kount)
                        arrListUnique(kount) = aList(loopvar)
                        kount = kount + 1
                    End If
                End If
            Next
        Catch excp As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetUniqueHeaderArrayElements()", excp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Load all log files into SQL DB
    ''' </summary>
    ''' <param name="bSingleFile"></param>
    ''' <param name="oWebApp"></param>
    ''' <param name="sOrginalLogFile"></param>
    Public Sub CreateSQLTemporaryTablesAndLoadIISLogData2(ByVal bSingleFile As Boolean, Optional ByVal oWebApp As SPWebApplication = Nothing, Optional ByVal sOrginalLogFile As String = "")
        Dim sTempLogFilesPath As String = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")
        Dim sCurrentLogFile As String = ""
        Dim arrLogFiles() As String = New String() {}
        Dim arrLogFileContent As String()
        Dim j As Integer
        Dim iPercent As Integer : Dim iTotCount As Integer : Dim iCounter As Integer
        On Error GoTo ErrHandler
        ' Single-file mode reads only the given path. Otherwise it reads every file in the
        ' temporary folder, in the order Directory.GetFiles returns them. A missing folder gives
        ' zero files, so the loop does nothing.
        If bSingleFile Then
            ReDim Preserve arrLogFiles(0)
            arrLogFiles(0) = sOrginalLogFile
        Else
            If Directory.Exists(sTempLogFilesPath) Then
                arrLogFiles = Directory.GetFiles(sTempLogFilesPath)
            End If
        End If
        Dim iRecordCount As Integer = 0
        iTotCount = arrLogFiles.Length
        iCounter = 0
        For Each sLogFile As String In arrLogFiles
            sCurrentLogFile = ""
            sCurrentLogFile = sLogFile
            iCounter += 1
            ' The / operator gives a Double, and assigning it to an Integer rounds it. Example:
            ' file 1 of 3 gives 33.33, stored as 33; file 3 of 4 gives 75.
            iPercent = (iCounter * 100) / iTotCount

            arrLogFileContent = File.ReadAllLines(sLogFile)
            If arrLogFileContent.Length > 0 Then
                ' The first "#Fields:" line fixes the column layout for the whole file. Each split
                ' file holds exactly one block, so it has one header.
                Dim key As Integer = Array.FindIndex(Of String)(arrLogFileContent, 0, arrLogFileContent.Length, AddressOf IsFieldsHeaderLine)
                ' Removing the "#Fields:" prefix and trimming leaves the field names separated by
                ' single spaces.
                Dim strHeaderLine As String = Trim(arrLogFileContent((key)).Replace("#Fields:", ""))
                'Reading headers
                Dim items As Integer = 0
                Dim Info As String = ""
                Dim otherinfo = ""
                Dim headerFields() = strHeaderLine.Split(" "c)
                items = headerFields.Length
                Dim dateIndex As Integer = 0
                Dim timeIndex As Integer = 0
                Dim csUrlIndex As Integer = 0
                Dim csUserIndex As Integer = 0
                Dim scStatusIndex As Integer = 0
                'processing each log file entries
                If Not String.IsNullOrEmpty(strHeaderLine) Then
                    If Not strHeaderLine.Contains("cs-uri-stem") Then
                        csUrlIndex = -1
                    End If
                    If Not strHeaderLine.Contains("cs-username") Then
                        csUserIndex = -1
                    End If
                    If Not strHeaderLine.Contains("sc-status") Then
                        scStatusIndex = -1
                    End If
                End If
                ' A field's position in the header is its column index in every data line.
                ' Example: "date time s-ip cs-method cs-uri-stem" sets dateIndex 0, timeIndex 1
                ' and csUrlIndex 4.
                For i = 0 To (headerFields.Length - 1)
                    If headerFields(i) = "date" Then
                        dateIndex = i
                    ElseIf headerFields(i) = "time" Then
                        timeIndex = i
                    ElseIf headerFields(i) = "cs-uri-stem" Then
                        csUrlIndex = i
                    ElseIf headerFields(i) = "cs-username" Then
                        csUserIndex = i
                    ElseIf headerFields(i) = "sc-status" Then
                        scStatusIndex = i
                    End If
                Next
                For j = 1 To arrLogFileContent.Length - 1
                    If Not String.IsNullOrEmpty(Trim(arrLogFileContent(j))) Then
                        If Not arrLogFileContent(j).StartsWith("#") Then
                            Dim dtDate As DateTime
                            Dim dtTime As DateTime
                            Dim cUri As String = ""
                            Dim strUser As String = ""
                            Dim strStatus As String = ""
                            ' Each value is taken by splitting the line on single spaces and
                            ' picking the column at the header's index. CDate parses the date and
                            ' time text using the current culture's rules.
                            dtDate = CDate(arrLogFileContent(j).Split(" "c).GetValue(dateIndex))
                            dtTime = CDate(arrLogFileContent(j).Split(" "c).GetValue(timeIndex))
                            'split with space separator
                            If Not csUrlIndex = -1 Then cUri = CStr(arrLogFileContent(j).Split(" "c).GetValue(csUrlIndex))
                            If Not csUserIndex = -1 Then strUser = CStr(arrLogFileContent(j).Split(" "c).GetValue(csUserIndex))
                            If Not scStatusIndex = -1 Then strStatus = CStr(arrLogFileContent(j).Split(" "c).GetValue(scStatusIndex))
                            ' Only the "Site User Logon" report looks further at entries. Entries
                            ' with an empty username, or with "-" (which IIS writes for anonymous
                            ' requests), are passed over, and each remaining entry has its status
                            ' logged.
                            If _reportName = "Site User Logon" Then
                                If Not String.IsNullOrEmpty(strUser) Then
                                    If Not strUser = "-" Then
                                        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", "status: " + strStatus)
                                        If strStatus = "200" Then
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                If arrLogFileContent.Length > 0 Then
                    [Array].Clear(arrLogFileContent, 0, arrLogFileContent.Length - 1)
                End If
                headerFields = Nothing
            End If
        Next
        arrLogFiles = Nothing
        arrLogFileContent = Nothing
        ' The temporary folder is deleted recursively after every file is read, even in
        ' single-file mode, so the split files made by ReadFileAndSeparateEntriesWRtoHeaders
        ' must be loaded here before any later split runs.
        If Directory.Exists(sTempLogFilesPath) Then
            Directory.Delete(sTempLogFilesPath, True)
        End If
        Exit Sub
ErrHandler:
        ' When a file was in progress, its path and the file counters are logged as well. Resume
        ' Next then continues with the next statement.
        If String.IsNullOrEmpty(sCurrentLogFile) Then
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description)
        Else
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CreateSQLTemporaryTablesAndLoadIISLogData()", Err.Description, "IIS log File: " & sCurrentLogFile, _
            "Total files: " & iTotCount & " , Current file count: " & iCounter)
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads and replaces SettingsTable directly, so the caller and the class share the same
    ''' DataTable instance.
    ''' </summary>
    Public Property ReportTable() As DataTable
        Get
            Return SettingsTable
        End Get
        Set(ByVal value As DataTable)
            SettingsTable = value
        End Set
    End Property

End Class
#End Region
