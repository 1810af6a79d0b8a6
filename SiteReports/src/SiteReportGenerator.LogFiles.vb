' Handles the start and cancel events of a data-collection run, checks whether the current user
' has the SharePoint rights a chosen report needs, counts webs, and prepares W3C-style log files
' whose column layout is announced by "#Fields" directive lines. For the log files,
' NeedToProcessLogFile3 filters files by their last write date, and NeedToSplitLogFiles3 uses
' IsFieldsHeaderLine to find files with more than one header. ProcessLogFileEntries2 passes a file
' to ReadAndSeparateLogEntries, which cuts it into one block per "#Fields" line and hands each
' block to CopyLogFilesToSettings. CopyLogFilesToSettings writes each block to the next free
' numbered file under the IISLogFiles folder. Cancel and permission state is shared through the
' flags on Common and the fields below.
Imports System.IO
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports Pelvera.PELMEDOR
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Workflow

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Set to True by OnProcessCancel; no code in this file reads it.
    ''' </summary>
    Private _cancelRequested As Boolean
    ''' <summary>
    ''' Backing store for LogFiles; no code in this file fills it.
    ''' </summary>
    Private _logFiles As ArrayList

    ''' <summary>
    ''' Records a user's cancel request in two places, this instance's _cancelRequested and the
    ''' shared Common.IsCancelNeeded, so code that checks either flag sees the request.
    ''' </summary>
    Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs)

        UpdateStatus("Canceling...", 0)
        _cancelRequested = True
        vv.CanCancel = False

        e.Cancel = True
        Common.IsCancelNeeded = True
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "processStatusUpdater_ProcessCancel()", "Data collection has been canceled by the user.")

    End Sub

    ''' <summary>
    ''' The order matters: UniversalUpdater is attached to vv before lh runs and detached after it
    ''' returns, so lh runs with the updater bound under this process name.
    ''' </summary>
    Private Sub OnProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs)
        Call UniversalUpdater.Attach(vv, e.ProcessName)
        vv.CanCancel = True
        Call lh()
        Call UniversalUpdater.Detach()
    End Sub

    ''' <summary>
    ''' Chooses the rights needed for the current _reportName. If any are missing, it logs them,
    ''' sets Common.GUserPermissionError and adds one row to the task's user-permission error table.
    ''' The passed web is closed and disposed in every case, so callers must not use it afterwards.
    ''' </summary>
    Public Sub CheckSitePermissions(ByVal web As SPWeb)
        On Error GoTo ErrorHandler
        Dim sqlAdapter As SqlDataAdapter
        Dim dtFarmPermissionError As New DataTable
        sqlAdapter = New SqlDataAdapter()
        Dim strAccessRights As String = ""
        ' Within each group, a failed check does not add to the list; it replaces it with the
        ' group's full rights list. Example: for "Site Summary", a user who lacks only ViewPages
        ' gets all three lines. A report name not listed here leaves strAccessRights empty, and
        ' nothing is recorded.
        Select Case _reportName
            Case "Site People ans Groups", "Site Permissions", "Web Pages", "Web Parts", "Site Summary", "Invited Users - Feature Status"
                If web.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site"
                End If
                If web.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site"
                End If
                If web.DoesUserHavePermissions(SPBasePermissions.ManageWeb) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site"
                End If

            Case "Content Alerts", "Site Settings", "List Templates", "Site Templates", "Site Content Types", "Site Security", "Site Permission Levels", "Recycle Bin Summary", "Site Columns"
                If web.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages"
                End If
                If web.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages"
                End If

            Case "Site Features", "Page Hits", "Site Visitors", "Site Hits Summary", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Custom Events", "Audit Log Trimming"
                If web.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site" & vbCrLf & "- View Usage Data"
                End If
                If web.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site" & vbCrLf & "- View Usage Data"
                End If
                If web.DoesUserHavePermissions(SPBasePermissions.ManageWeb) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site" & vbCrLf & "- View Usage Data"
                End If
                If web.DoesUserHavePermissions(SPBasePermissions.ViewUsageData) = False Then
                    strAccessRights = "- Browse Directories" & vbCrLf & "- View Pages" & vbCrLf & "- Manage Web Site" & vbCrLf & "- View Usage Data"
                End If
        End Select

        If strAccessRights <> "" Then
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(strAccessRights, "", "")
            Common.GUserPermissionError = True
            ' The table name is the fixed prefix followed by Common.TaskTableName, so each task
            ' writes to its own table. The SqlCommandBuilder derives the INSERT from this SELECT.
            sqlAdapter = New SqlDataAdapter("SELECT * FROM UserPermErrorTable" & Common.TaskTableName, DbConnection)
            Dim sqlBuilder As New SqlCommandBuilder(sqlAdapter)
            sqlAdapter.InsertCommand = sqlBuilder.GetInsertCommand
            ' Fill loads the rows already in the table. Update then sends only the newly added row
            ' as an INSERT, because the loaded rows are unchanged.
            sqlAdapter.Fill(dtFarmPermissionError)
            If Not dtFarmPermissionError Is Nothing Then
                Dim drFarmPermissionError As DataRow
                drFarmPermissionError = dtFarmPermissionError.NewRow
                drFarmPermissionError("Web Application") = web.Title
                drFarmPermissionError("Web URL") = web.Url
                drFarmPermissionError("Resolution") = "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at web application level:" & vbCrLf & strAccessRights
                dtFarmPermissionError.Rows.Add(drFarmPermissionError)
                If Not drFarmPermissionError Is Nothing Then
                    drFarmPermissionError = Nothing
                End If
                sqlAdapter.Update(dtFarmPermissionError)

            End If

            If Not dtFarmPermissionError Is Nothing Then
                dtFarmPermissionError = Nothing
            End If
            If Not sqlAdapter Is Nothing Then
                sqlAdapter = Nothing
            End If
            ' When _includeHidden is True, a second log entry with the web URL is written, on top
            ' of the plain rights list logged above.
            If _includeHidden = True Then
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CheckSitePermission()", "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at web application level:" & vbCrLf & strAccessRights & "(URL-" & web.Url & ")")
            End If
        End If

        ' The web is disposed here even though the caller created it.
        If Not web Is Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        Exit Sub
' Because of Resume Next, an error in any statement is logged with its number, description and the
' web URL, and execution continues with the following statement.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CheckSitePermission()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Each site collection counts as 1 for its root web, plus the root web's direct subwebs
    ''' (SPWeb.Webs holds immediate children only). Example: two collections whose root webs have 3
    ''' and 0 subwebs give (1+3)+(1+0) = 5. The total is returned boxed as Object.
    ''' </summary>
    Public Function CountSiteWebs(ByVal webApplication As SPWebApplication) As Object
        On Error GoTo ErrorHandler
        Dim counter, tempSubWebCounter As Integer
        Dim site As SPSite
        Dim sitesCollection As SPSiteCollection = webApplication.Sites
        counter = 0
        For Each site In sitesCollection
            Using web As SPWeb = site.RootWeb
                counter = counter + 1
                tempSubWebCounter = counter + web.Webs.Count
                counter = tempSubWebCounter
                web.Dispose()
            End Using
            ' Each SPSite is disposed as soon as it has been counted, so only one is held open at
            ' a time.
            site.Dispose()
        Next
        sitesCollection = Nothing
        Return counter
' Resume Next skips the failing statement, so a site that throws is left out or only partly
' counted, and the loop goes on.
ErrorHandler:
        Resume Next
    End Function

    ''' <summary>
    ''' This method is used to get the Web Template applied to a web
    ''' </summary>
    Private Function GetWebTemplateName(ByVal web As SPWeb) As String
        Dim webtemplatesc As SPWebTemplateCollection
        ' Templates are requested for locale ID 1033 only, so a template that exists only under
        ' another locale is not matched.
        webtemplatesc = web.Site.GetWebTemplates(1033)
        Dim webtemplates As SPWebTemplate
        Dim webTemplateName As String = ""
        For Each webtemplates In webtemplatesc

            ' The key is built from the web's template and configuration. Example: template "STS"
            ' with configuration 0 gives "STS#0". The result is therefore either that same string
            ' or an empty string when no template name matches.
            If web.WebTemplate.ToString & "#" & web.Configuration.ToString = webtemplates.Name Then
                webTemplateName = webtemplates.Name
            End If
        Next
        webtemplatesc = Nothing

        Return webTemplateName
    End Function

    Public Property LogFiles() As ArrayList
        Get
            Return _logFiles
        End Get
        Set(ByVal value As ArrayList)
            _logFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Not stored separately: it reads and writes HasMissingPaths directly.
    ''' </summary>
    Public Property IsProcessing() As Boolean
        Get
            Return HasMissingPaths
        End Get
        Set(ByVal value As Boolean)
            HasMissingPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Decides from the file's last write date in UTC. It compares either against a days-back
    ''' window or against the report's start and end dates. Any error is logged and the method
    ''' returns False.
    ''' </summary>
    Private Function NeedToProcessLogFile3(ByVal file As String) As Boolean
        Dim needToProLfile As Boolean = False
        Try
            If Common.ReportDaysOptionSelected = True Then
                ' DaysBack is refreshed from Common.ReportDays only when _includeHidden is False
                ' and the date range has changed; otherwise its earlier value is used.
                If Not _includeHidden AndAlso Common.IsReportDaysDateRangeChanged Then
                    DaysBack = Common.ReportDays
                End If

                Dim dateTimeNow As DateTime = DateTime.UtcNow
                Dim dateNow As Date = dateTimeNow.Date
                Dim directoryCreatedDateTime As DateTime = Directory.GetLastWriteTimeUtc(file)
                Dim directoryCreatedDate As Date = directoryCreatedDateTime.Date

                ' Whole calendar days between today and the write date. Example: with DaysBack =
                ' 7, a file last written 6 days ago gives 6 < 7 and is processed, while one
                ' written 7 days ago is not.
                Dim difference As Integer = (dateNow.Subtract(directoryCreatedDate)).Days

                If difference < DaysBack Then
                    needToProLfile = True
                End If
            Else
                ' Both ends are inclusive, and the comparison uses the date part of the write
                ' time.
                If Directory.GetLastWriteTimeUtc(file).Date >= Common.ReportStartDate And Directory.GetLastWriteTimeUtc(file).Date <= Common.ReportEndDate Then
                    needToProLfile = True
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "NeedToProcessLogFile()", Err.Number.ToString & vbTab & Err.Description)
        End Try
        Return needToProLfile
    End Function

    ''' <summary>
    ''' Returns True only when the file has more than one "#Fields:" line and SortUnique leaves more
    ''' than one entry in itemHeaders. No header, one header, or a read error (which is logged)
    ''' gives False.
    ''' </summary>
    Private Function NeedToSplitLogFiles3(ByVal logFile As String, ByVal webApplication As SPWebApplication) As Boolean
        Dim entries As String() = New String() {}
        Dim foundHeaders As String()
        Dim itemHeaders As String() = New String() {}
        Dim fileSplitNeeded As Boolean = False
        Try

            entries = File.ReadAllLines(logFile)

            If entries IsNot Nothing And entries.Length > 0 Then
                foundHeaders = Array.FindAll(entries, New Predicate(Of String)(AddressOf IsFieldsHeaderLine))

                ' With exactly one header there is nothing to separate, so sorting is needed only
                ' when more than one header is found.
                If foundHeaders.Length > 1 Then
                    SortUnique(foundHeaders, itemHeaders)

                    If itemHeaders.Length > 1 Then
                        fileSplitNeeded = True
                    Else
                        fileSplitNeeded = False
                    End If
                ElseIf foundHeaders.Length = 1 Then
                    fileSplitNeeded = False
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "NeedToSplitLogFiles()", Err.Number.ToString & vbTab & Err.Description)
        Finally

            entries = Nothing
            foundHeaders = Nothing
            itemHeaders = Nothing
        End Try
        Return fileSplitNeeded
    End Function

    ''' <summary>
    ''' Passes the file straight to ReadAndSeparateLogEntries, which always writes blocks regardless
    ''' of NeedToSplitLogFiles3. Exceptions that reach this method are logged.
    ''' </summary>
    Private Sub ProcessLogFileEntries2(ByVal logFile As String, ByVal webApplication As SPWebApplication)
        Dim fileName As String = ""
        Dim isFileSplitNeeded As Boolean = False

        Try

            fileName = Mid(logFile, InStrRev(logFile, "\") + 1)

            ReadAndSeparateLogEntries(logFile, webApplication)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ProcessLogFileEntries()", Err.Number.ToString & vbTab & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the file into blocks, each beginning with a "#Fields" line followed by the data lines
    ''' after it. Lines before the first "#Fields" line are dropped. Example: "#Software", "#Fields:
    ''' a", "x", "#Fields: b", "y" gives the block ["#Fields: a","x"] and then ["#Fields: b","y"].
    ''' </summary>
    Private Sub ReadAndSeparateLogEntries(ByVal logFile As String, ByVal webApplication As SPWebApplication)
        Dim counter As Integer = 0
        Dim tempIndex As Integer = 0
        Dim totalEntries As Long = 0
        Dim headerCounter As Long = 0
        Dim totalEntriesCount As Long = 0

        Dim headerfileName As String = "logfile"
        Dim parentDirectory As String = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")

        Dim entries As String() = New String() {}
        Dim header As String() = New String() {}
        Dim startedHeaderAddition As Boolean = False
        Dim fileSplitNeeded As Boolean = False
        Dim newFileName As String = ""

        On Error GoTo ErrorHandler

        entries = File.ReadAllLines(logFile)

        If entries IsNot Nothing And entries.Length > 0 Then
            fileSplitNeeded = True
        End If

        If fileSplitNeeded = True Then
            ' CopyLogFilesToSettings does not create the folder, so the folder must exist before
            ' the first block is written.
            If Not Directory.Exists(parentDirectory) Then
                Directory.CreateDirectory(parentDirectory)
            End If
            newFileName = Path.GetFileNameWithoutExtension(logFile).Trim()

            totalEntries = entries.Length
            For Each entry As String In entries
                totalEntriesCount = totalEntriesCount + 1
                ' A new header closes the block in progress: that block is written out, then
                ' header is reused from index 0 for the new block.
                If entry.StartsWith("#Fields") Then

                    If startedHeaderAddition = True Then
                        CopyLogFilesToSettings("", header, True, newFileName)

                        Array.Clear(header, 0, header.Length - 1)
                        headerCounter = 0
                    End If

                    headerCounter = headerCounter + 1
                    startedHeaderAddition = True
                    Array.Resize(header, CInt(headerCounter))
                    header(CInt(headerCounter - 1)) = entry
                Else

                    If startedHeaderAddition = True Then
                        ' Other directive lines such as "#Software" or "#Date" are left out of the
                        ' blocks, so each output file holds just one header line and its data.
                        If Not entry.StartsWith("#") Then
                            headerCounter = headerCounter + 1
                            Array.Resize(header, CInt(headerCounter))
                            header(CInt(headerCounter - 1)) = entry
                        End If
                        ' The last line of the file ends the final block, which is written here
                        ' because no later "#Fields" line will trigger it.
                        If totalEntries = totalEntriesCount Then
                            CopyLogFilesToSettings("", header, True, newFileName)
                        End If
                    End If
                End If
            Next
        End If

        header = Nothing
        entries = Nothing
        Exit Sub
' Each failing statement is logged and skipped, so one bad block does not stop the remaining lines
' from being processed.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ReadFileAndSeparateEntriesWRtoHeaders()", Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Shared so it can serve as a Predicate for Array.FindAll. The splitter in
    ''' ReadAndSeparateLogEntries tests for "#Fields" without the colon, so the two do not use
    ''' exactly the same test.
    ''' </summary>
    Private Shared Function IsFieldsHeaderLine(ByVal line As String) As Boolean
        If line.Length > 7 Then
            If line.StartsWith("#Fields:") Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies a log file, or writes log entries, to a new numbered log file in the PELMEDOR Settings directory.
    ''' </summary>
    ''' <param name="pathOfFile">If you want to copy and existing log file(actual file), pass the file name to the input parameter.</param>
    ''' <param name="arrayOfEntries">If you want to write data as string array, pass the array of string.</param>
    ''' <param name="methodType">If you want to write data from string array, pass the value True, otherwise False.</param>
    ''' <param name="newFileSufix">needs if you want to add sufix to new Log files</param>
    Private Sub CopyLogFilesToSettings(ByVal pathOfFile As String, Optional ByVal arrayOfEntries As String() = Nothing, Optional ByVal methodType As Boolean = False, Optional ByVal newFileSufix As String = "")
        Dim counter As Integer = 0
        Dim clonedLogFileSettingsPath As String = ""

        Dim parentDirectory As String = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\IISLogFiles")

        On Error GoTo ErrorHandler
        ' Probes numbered names from 1 upward until it finds one that does not exist, so earlier
        ' output files are never overwritten.
        While (True)

            ' The value passed as newFileSufix begins the file name. Example: "access" gives
            ' "access_file1.log", or "access_file2.log" if the first already exists.
            clonedLogFileSettingsPath = Path.Combine(parentDirectory, newFileSufix & "_file" & (counter + 1) & ".log")
            If File.Exists(clonedLogFileSettingsPath) Then
                counter = counter + 1
            Else
                If methodType = True Then
                    File.WriteAllLines(clonedLogFileSettingsPath, arrayOfEntries)
                Else
                    File.Copy(pathOfFile, clonedLogFileSettingsPath)
                End If
                ' If the write or copy above fails, Resume Next continues here, so the loop still
                ' ends after the first free name instead of retrying.
                Exit While
            End If
        End While
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CopyLogFilesIntoPELMEDORSettingsDirectory()", Err.Description)
        Resume Next
    End Sub

End Class
