' Gathers SharePoint report data into the shared _reportTable and sends each new row to the
' database through _reportAdapter right after the row is added. ReportListCheckedOut,
' GenerateReport3 and CollectAuditReport each reset or set the shared counters _entryCount and
' _processedCount and report progress. Each then handles only _currentList when _reportScope is 3,
' or passes the web's lists to EnumerateLists2. The recursive folder walkers write checked-out
' file rows or version history rows and poll ShouldCancelCollection inside their loops.
' GetActiveLogFileFormat maps an IIS logging object's plugin class id to a log format name.
#Region "Imports"

Imports Microsoft.SharePoint
Imports System.Data.SqlClient

#End Region

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region "Fields"

#End Region

#Region "Method"

#Region "Private Method"
    ''' <summary>
    ''' It retrieves the File format of log file
    ''' </summary>
    ''' <param name="oLogging"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetActiveLogFileFormat(ByVal oLogging As Object) As String
        ' A failing step is logged and the function returns an empty string.
        On Error GoTo ErrorHandler

        Dim sServerComment As String = "LocalHost"

        ' These four names serve both as the ADSI node names and as the values the function
        ' returns, so a format is reported by the same text used to look it up.
        Dim sNCSAFormat As String = "NCSA Common Log File Format"
        Dim sMicrosoftIISFormat As String = "Microsoft IIS Log File Format"
        Dim sW3CFormat As String = "W3C Extended Log File Format"
        Dim sODBCLogging As String = "ODBC Logging"

        Dim oNCSAIdentifier As Object
        Dim oMicrosoftIISIdentifier As Object
        Dim oW3CIdentifier As Object
        Dim oODBCLogIdentifier As Object

        Dim oObjectIdentifier As Object

        Dim sFilleFormat As String

        Dim sIISServer As Object
        ' Each GetObject call binds late to the named IIS logging node, and LogModuleId is read
        ' from that node. If any one of the four nodes is missing, the handler logs the error and
        ' the whole function returns an empty string.
        sIISServer = GetObject("IIS://" & sServerComment & "/Logging/" & sNCSAFormat)
        oNCSAIdentifier = sIISServer.LogModuleId

        sIISServer = GetObject("IIS://" & sServerComment & "/Logging/" & sMicrosoftIISFormat)
        oMicrosoftIISIdentifier = sIISServer.LogModuleId
        sIISServer = GetObject("IIS://" & sServerComment & "/Logging/" & sW3CFormat)
        oW3CIdentifier = sIISServer.LogModuleId
        sIISServer = GetObject("IIS://" & sServerComment & "/Logging/" & sODBCLogging)
        oODBCLogIdentifier = sIISServer.LogModuleId

        ' The caller's logging object is matched against the four module ids in order. The first
        ' equal id decides the result, and a class id that matches none of them gives an empty
        ' string.
        oObjectIdentifier = oLogging.LogPluginClsid
        If oObjectIdentifier = oNCSAIdentifier Then
            sFilleFormat = sNCSAFormat
        ElseIf oObjectIdentifier = oMicrosoftIISIdentifier Then
            sFilleFormat = sMicrosoftIISFormat
        ElseIf oObjectIdentifier = oW3CIdentifier Then
            sFilleFormat = sW3CFormat
        ElseIf oObjectIdentifier = oODBCLogIdentifier Then
            sFilleFormat = sODBCLogging
        Else
            sFilleFormat = ""
        End If
        ' Clearing the references releases the late-bound objects. Because oLogging is passed
        ' ByVal, only the local copy is cleared and the caller's object is unaffected.
        oNCSAIdentifier = Nothing
        oMicrosoftIISIdentifier = Nothing
        oW3CIdentifier = Nothing
        oODBCLogIdentifier = Nothing
        oObjectIdentifier = Nothing
        oLogging = Nothing

        Return sFilleFormat

' This handler is reached only through On Error, because the normal path has already returned.
ErrorHandler:
        ' The error is logged with its number and description separated by a tab, and an empty
        ' string is returned in place of a format name.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetActiveLogFileFormat()", CStr(Err.Number) & vbTab & Err.Description)
        Return ""
    End Function

    ''' <summary>
    ''' It collects info about checked out documents and writes info to DB table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReportListCheckedOut()
        ' The handler ends with Resume Next, so a failing step is logged and the sub carries on.
        ' For example, if CountListsByTemplate fails, _entryCount stays 0 and EnumerateLists2
        ' still runs.
        On Error GoTo ErrorHandler

        '' Initializing the total number of items to zero
        _entryCount = 0
        '' Initializing the number of items processed to zero
        _processedCount = 0

        ' A progress message with a value of 0 is sent before any counting starts.
        ReportProgress("Working on '" + _siteUrl + "'", 0)

        '' In case if user wants to run report for list.
        If _reportScope = 3 Then
            ' For a single list the total starts at 1, and CollectCheckedOutDocumentsReport2 then
            ' replaces it with the list's item count.
            _entryCount = 1
            CollectCheckedOutDocumentsReport2(_currentWeb, _currentList)
        Else
            Dim splistCollection As SPListCollection = _currentWeb.Lists
            ' For a whole web, the total is the number of lists that match _listTemplateFilter.
            ' EnumerateLists2 walks the web's lists from there.
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))
            EnumerateLists2(_currentWeb, splistCollection)
        End If

        Exit Sub
ErrorHandler:
        ' The web URL is appended to the error log entry so that a failure can be traced to the
        ' site it happened on.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListCheckedOutDocumentsInformation()", CStr(Err.Number) & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes the Checked Out Documents Information in Database
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="spList"></param>
    ''' <remarks></remarks>
    Private Sub CollectCheckedOutDocumentsReport2(ByVal web As SPWeb, ByVal spList As SPList)

        On Error GoTo ErrorHandler

        ' The flag is set on the web's list collection before the list's root folder is read and
        ' walked.
        web.Lists.IncludeRootFolder = True
        ' The list's item count becomes the progress total, and it replaces the provisional value
        ' of 1 set by the caller.
        _entryCount = spList.Items.Count
        ' The walk starts at the root folder, and WriteCheckedOutDocumentsToDb recurses from there
        ' into every subfolder.
        WriteCheckedOutDocumentsToDb(web, spList.RootFolder)
        Exit Sub
ErrorHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectCheckedOutDocumentsReport()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
        Resume Next

    End Sub

    ''' <summary>
    ''' It writes Checked Out Document Information in Database
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="spFolder"></param>
    ''' <remarks></remarks>
    Private Sub WriteCheckedOutDocumentsToDb(ByVal web As SPWeb, ByVal spFolder As SPFolder)
        ' The handler logs the error and resumes at the next statement, so one failing file does
        ' not stop the rest of the folder walk.
        On Error GoTo ErrorHandler

        For Each spFile As SPFile In spFolder.Files
            ' A cancel request ends only this folder's file loop. The subfolder loop below still
            ' recurses, and each nested call then checks cancellation in its own file loop.
            If ShouldCancelCollection() Then Exit For
            ' When no total is known (_entryCount is 0), it is set to 1 in place of counting this
            ' file, which keeps the progress total above zero.
            If _entryCount > 0 Then
                _processedCount = _processedCount + 1
            Else
                _entryCount = 1
            End If

            ' The marquee-style progress display is switched off only when a marquee text is set.
            ' The check repeats for every file.
            If Not String.IsNullOrEmpty(_marqueeText) Then
                TaskRunnerEvents.OnTaskRunnerMarquee(False)

            End If
            ' statusShown is reset on every pass of the loop, so the progress line below is raised
            ' for each checked-out file, not just once per folder.
            Dim statusShown As Boolean = False
            ' Only files whose check-out status is something other than None produce a row. Other
            ' files only advance the counter.
            If Not spFile.CheckOutStatus = SPFile.SPCheckOutStatus.None Then
                Dim drRow As DataRow = _reportTable.NewRow
                drRow("Web URL") = web.Url
                drRow("Web Title") = web.Title
                drRow("Item URL") = spFile.Url
                drRow("Created By") = spFile.Author.LoginName
                ' Stored times are converted from UTC into the web's regional time zone before
                ' being written.
                drRow("Created Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(spFile.TimeCreated)
                ' The size is turned into megabytes as text in the "#.000" format. For example,
                ' 3145728 bytes gives "3.000", and 524288 bytes gives ".500", because "#" prints
                ' no leading zero.
                drRow("Size (in MB)") = Format(spFile.TotalLength / (1024 * 1024), "#.000")
                drRow("Checked Out By") = spFile.CheckedOutBy.LoginName
                drRow("Checked Out Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(spFile.CheckedOutDate)
                drRow("Check Out Status") = spFile.CheckOutStatus.ToString()
                _reportTable.Rows.Add(drRow)
                drRow = Nothing
                ' Calling Update after every added row sends that row's insert to the database at
                ' once. A cancelled or failed run therefore keeps every row written up to that
                ' point.
                _reportAdapter.Update(_reportTable)
                If statusShown = False Then
                    ReportProgress("Retrieving " + _reportLabel + " information for '" + spFile.Url + "' in '" + web.Title + "'", 0)
                    statusShown = True
                End If

            End If
            _processedCount = _processedCount + 1
        Next

        ' Subfolders are handled depth-first after the current folder's files, with the same web
        ' used as the source of their rows.
        For Each folder As SPFolder In spFolder.SubFolders
            WriteCheckedOutDocumentsToDb(web, folder)
        Next

        Exit Sub
ErrorHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListCheckedOutDocumentsInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
        Resume Next

    End Sub

    ''' <summary>
    ''' It collects version history info and writes info to DB table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateReport3()
        ' Every error in this sub is skipped silently, with nothing logged, and execution goes on
        ' with the next statement.
        On Error Resume Next

        _entryCount = 0
        _processedCount = 0

        ReportProgress("Working on '" + _siteUrl + "'", 0)

        Dim rootFolder As SPFolder
        If _reportScope = 3 Then
            _entryCount = 1
            ' This branch does the single-list setup inline, repeating the steps of
            ' CollectCheckedOutDocumentsReport2, and the item count replaces the total set just
            ' above.
            _currentWeb.Lists.IncludeRootFolder = True
            rootFolder = _currentList.RootFolder
            _entryCount = _currentList.Items.Count
            ' The walk starts at the list's root folder, and WriteVersionHistoryToDb recurses into
            ' subfolders when the list is a library.
            WriteVersionHistoryToDb(_currentWeb, _currentList, rootFolder)
        Else
            Dim splistCollection As SPListCollection = _currentWeb.Lists
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))
            ' For a whole web, the total and the list enumeration work the same way as in
            ' ReportListCheckedOut.
            EnumerateLists2(_currentWeb, splistCollection)
        End If

    End Sub

    ''' <summary>
    ''' For libraries, walks the folder tree and writes rows for each non-.aspx file. A file that
    ''' has a list item gets one row per version-history field of its first item version, then more
    ''' rows per field for each stored file version with a matching version label. A file that has
    ''' no list item gets one summary row plus one row per stored file version, and these rows have
    ''' no field columns. For other lists, it writes one row per item, per version and per
    ''' version-history field.
    ''' </summary>
    Private Sub WriteVersionHistoryToDb(ByVal web As SPWeb, ByVal spList As SPList, ByVal item As SPFolder)
        Dim obj As SPFile

        Dim drRow As DataRow
        ' colListItemVersion is reused. First it holds the first item version, then the item
        ' version that matches each stored file version, and it is cleared before each use.
        Dim colListItemVersion As SPListItemVersion = Nothing
        On Error GoTo ErrorHandler

        Dim statusShown As Boolean = False
        If CommonFunctions2.IsLibrary3(spList) Then
            If item IsNot Nothing Then
                If item.Exists Then
                    ' The marquee is switched off once per folder, before that folder's files are
                    ' processed.
                    If Not String.IsNullOrEmpty(_marqueeText) Then
                        TaskRunnerEvents.OnTaskRunnerMarquee(False)
                    End If
                    For Each obj In item.Files
                        colListItemVersion = Nothing
                        ' A cancel request here leaves the whole sub, so this folder's subfolders
                        ' are not visited.
                        If ShouldCancelCollection() Then Exit Sub
                        If Not obj Is Nothing Then
                            ' Files whose URL ends in ".aspx" are skipped, although they still
                            ' advance _processedCount at the end of the loop.
                            If Not obj.Url.EndsWith(".aspx") Then
                                Dim fileItem As SPListItem = obj.Item
                                If Not fileItem Is Nothing Then
                                    Dim allVersions As SPListItemVersionCollection = fileItem.Versions
                                    ' Each file with a list item adds 1 to the processed count
                                    ' here, and another 1 is added at the end of the file loop.
                                    If _entryCount > 0 Then
                                        _processedCount = _processedCount + 1
                                    Else
                                        _entryCount = 1
                                    End If
                                    If allVersions IsNot Nothing Then
                                        ' The loop exits after its first pass, so only the first
                                        ' entry of the collection is kept. An empty collection
                                        ' leaves colListItemVersion as Nothing, and then no
                                        ' first-version field rows are written.
                                        For Each objVersion As SPListItemVersion In allVersions
                                            colListItemVersion = objVersion
                                            Exit For
                                        Next
                                    End If
                                    If Not colListItemVersion Is Nothing Then
                                        Dim objFields As SPFieldCollection = colListItemVersion.Fields
                                        If objFields IsNot Nothing Then
                                            ' One row is added for every field that has
                                            ' ShowInVersionHistory set: the file-level values, the field and its value.
                                            For Each objField As SPField In objFields
                                                If objField IsNot Nothing Then
                                                    ' Only fields flagged ShowInVersionHistory produce
                                                    ' rows, so a file with five such fields gets five
                                                    ' rows for this version.
                                                    If objField.ShowInVersionHistory Then
                                                        drRow = _reportTable.NewRow
                                                        drRow("Item URL") = obj.Url
                                                        ' In these first-version rows, both Latest Version
                                                        ' and Version ID come from the file's major and
                                                        ' minor numbers. For example, major 2 and minor 1
                                                        ' give "2.1".
                                                        drRow("Latest Version") = obj.MajorVersion & "." & obj.MinorVersion
                                                        ' The 1 adds the file itself to its stored earlier
                                                        ' versions. For example, two stored versions give a
                                                        ' count of 3.
                                                        drRow("Number of Versions") = obj.Versions.Count + 1
                                                        drRow("Version ID") = obj.MajorVersion & "." & obj.MinorVersion
                                                        drRow("Created By") = obj.Author.LoginName
                                                        drRow("Created Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(obj.TimeCreated)
                                                        drRow("Modified By") = obj.ModifiedBy.LoginName
                                                        drRow("Modified Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(obj.TimeLastModified)
                                                        drRow("Size (in MB)") = Format(obj.TotalLength / (1024 * 1024), "#.000")
                                                        drRow("Changed Field") = objField.Title
                                                        drRow("Changed Value") = VersionFieldValue(colListItemVersion, objField)
                                                        _reportTable.Rows.Add(drRow)
                                                        drRow = Nothing
                                                        _reportAdapter.Update(_reportTable)
                                                        If statusShown = False Then
                                                            ReportProgress("Retrieving  " + _reportLabel + " information for '" + obj.ServerRelativeUrl & "' in '" + web.Title & "'", 0)
                                                            statusShown = True
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    colListItemVersion = Nothing
                                    ' In this second pass, each stored file version is paired with
                                    ' the item version that has the same label. A file version
                                    ' without a match writes nothing.
                                    Dim colVersionManager As SPFileVersionCollection = obj.Versions
                                    If colVersionManager IsNot Nothing Then
                                        For Each objFileVersion As SPFileVersion In colVersionManager
                                            If ShouldCancelCollection() Then Exit Sub
                                            colListItemVersion = Nothing
                                            If allVersions IsNot Nothing Then
                                                For Each objVersion As SPListItemVersion In allVersions
                                                    ' The labels are compared as exact strings, so "1.0"
                                                    ' matches only "1.0".
                                                    If objVersion.VersionLabel.ToString() = objFileVersion.VersionLabel.ToString() Then
                                                        colListItemVersion = objVersion
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If Not colListItemVersion Is Nothing Then
                                                Dim objFields As SPFieldCollection = colListItemVersion.Fields
                                                If objFields IsNot Nothing Then
                                                    For Each objField As SPField In objFields
                                                        If objField IsNot Nothing Then
                                                            If objField.ShowInVersionHistory Then
                                                                drRow = _reportTable.NewRow
                                                                drRow("Item URL") = obj.Url
                                                                ' The vti_sourcecontrolversion property is trimmed
                                                                ' by Mid from position 2, which drops its first
                                                                ' character.
                                                                drRow("Latest Version") = Mid(obj.Properties("vti_sourcecontrolversion"), 2)
                                                                drRow("Number of Versions") = obj.Versions.Count + 1
                                                                ' Version ID comes from the stored file version's
                                                                ' own property, while Latest Version comes from the
                                                                ' current file. Every row for one file therefore
                                                                ' shares the same Latest Version.
                                                                drRow("Version ID") = Mid(objFileVersion.Properties("vti_sourcecontrolversion"), 2)
                                                                drRow("Created By") = obj.Author.LoginName
                                                                drRow("Created Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(obj.TimeCreated)
                                                                ' For stored versions, the Modified columns come
                                                                ' from the version's creator and creation time
                                                                ' instead of from the file.
                                                                drRow("Modified By") = objFileVersion.CreatedBy.LoginName
                                                                drRow("Modified Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(objFileVersion.Created)
                                                                ' Here the size text is converted back into a
                                                                ' Double. For example, 524288 bytes gives ".500",
                                                                ' which becomes 0.5.
                                                                drRow("Size (in MB)") = CDbl(Format(objFileVersion.Size / (1024 * 1024), "#.000"))
                                                                drRow("Changed Field") = objField.Title
                                                                drRow("Changed Value") = VersionFieldValue(colListItemVersion, objField)
                                                                _reportTable.Rows.Add(drRow)
                                                                drRow = Nothing
                                                                _reportAdapter.Update(_reportTable)
                                                                If statusShown = False Then
                                                                    ReportProgress("Retrieving  " & _reportLabel & " information for '" & obj.ServerRelativeUrl & "' in '" & web.Title & "'", 0)
                                                                    statusShown = True
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    ' For a file with no list item, this branch writes the same
                                    ' file columns without the Changed Field and Changed Value
                                    ' columns.
                                    If _entryCount > 0 Then
                                        _processedCount = _processedCount + 1
                                    Else
                                        _entryCount = 1
                                    End If
                                    drRow = _reportTable.NewRow
                                    drRow("Item URL") = obj.Url
                                    drRow("Latest Version") = obj.MajorVersion & "." & obj.MinorVersion
                                    drRow("Number of Versions") = obj.Versions.Count + 1
                                    drRow("Version ID") = obj.MajorVersion & "." & obj.MinorVersion
                                    drRow("Created By") = obj.Author.LoginName
                                    drRow("Created Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(obj.TimeCreated)
                                    drRow("Modified By") = obj.ModifiedBy.LoginName
                                    drRow("Modified Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(obj.TimeLastModified)
                                    drRow("Size (in MB)") = Format(obj.TotalLength / (1024 * 1024), "#.000")
                                    _reportTable.Rows.Add(drRow)
                                    drRow = Nothing
                                    _reportAdapter.Update(_reportTable)
                                    If statusShown = False Then
                                        ReportProgress("Retrieving  " & _reportLabel & " information for '" & obj.ServerRelativeUrl & "' in '" & web.Title & "'", 0)
                                        statusShown = True
                                    End If
                                    Dim colVersionManager As SPFileVersionCollection = obj.Versions
                                    ' Unlike the branch above, this loop does not test the version
                                    ' collection for Nothing before enumerating it.
                                    For Each objFileVersion As SPFileVersion In colVersionManager
                                        If ShouldCancelCollection() Then Exit Sub
                                        If Not objFileVersion Is Nothing Then
                                            drRow = _reportTable.NewRow
                                            drRow("Item URL") = obj.Url
                                            drRow("Latest Version") = Mid(obj.Properties("vti_sourcecontrolversion"), 2)
                                            drRow("Number of Versions") = obj.Versions.Count + 1
                                            drRow("Version ID") = Mid(objFileVersion.Properties("vti_sourcecontrolversion"), 2)
                                            drRow("Created By") = obj.Author.LoginName
                                            drRow("Created Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(obj.TimeCreated)
                                            drRow("Modified By") = objFileVersion.CreatedBy.LoginName
                                            drRow("Modified Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(objFileVersion.Created)
                                            drRow("Size (in MB)") = CDbl(Format(objFileVersion.Size / (1024 * 1024), "#.000"))
                                            _reportTable.Rows.Add(drRow)
                                            drRow = Nothing
                                            _reportAdapter.Update(_reportTable)
                                            If statusShown = False Then
                                                ReportProgress("Retrieving  " & _reportLabel & " information for '" & obj.ServerRelativeUrl & "' in '" & web.Title & "'", 0)
                                                statusShown = True
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' This runs for every file, including skipped .aspx files and files with
                        ' no list item.
                        _processedCount = _processedCount + 1
                    Next
                    For Each sp As SPFolder In item.SubFolders
                        If ShouldCancelCollection() Then Exit Sub
                        If Not sp Is Nothing Then
                            ' The subfolder name is compared after being upper-cased, so a folder
                            ' named "Forms" in any letter case is skipped.
                            If sp.Name.ToUpper() <> "FORMS" Then
                                ' This second cancel check ends only the subfolder loop, while the
                                ' check just above leaves the whole sub.
                                If ShouldCancelCollection() Then Exit For
                                WriteVersionHistoryToDb(web, spList, sp)
                            End If
                        End If
                    Next
                End If
            End If
        Else  '' It is for list child item version history if you run reports on list level
            ' The non-library branch does not use the folder argument and reads the list's items
            ' directly, so it is not recursive.
            If spList IsNot Nothing Then      ''List item is not a folder
                If Not String.IsNullOrEmpty(_marqueeText) Then
                    TaskRunnerEvents.OnTaskRunnerMarquee(False)
                End If
                Dim index As Integer
                Dim Int32Version As Integer

                For Each listItem As SPListItem In spList.Items
                    If ShouldCancelCollection() Then Exit Sub
                    If listItem IsNot Nothing Then
                        Dim allVersions As SPListItemVersionCollection = listItem.Versions

                        If allVersions IsNot Nothing Then
                            index = 0
                            For Each itemVersion As SPListItemVersion In allVersions
                                ' The first version's VersionId divided by 512 is used as Latest
                                ' Version. Assigning the result to an Integer rounds it. For
                                ' example, 1024 gives 2, while 513 (1.001953125) gives 1.
                                Int32Version = itemVersion.VersionId / 512
                                Exit For
                            Next

                            ' The enumeration starts again from the beginning, so the first
                            ' version that was read for Latest Version also gets its own rows.
                            For Each itemVersion As SPListItemVersion In allVersions
                                If Not itemVersion Is Nothing Then
                                    If _entryCount > 0 Then
                                        _processedCount = _processedCount + 1
                                    Else
                                        _entryCount = 1
                                    End If
                                    Dim objFields As SPFieldCollection = itemVersion.Fields
                                    If objFields IsNot Nothing Then
                                        For Each objField As SPField In objFields
                                            If objField IsNot Nothing Then
                                                If objField.ShowInVersionHistory Then
                                                    drRow = _reportTable.NewRow
                                                    drRow("Item Url") = listItem.Url.ToString()
                                                    drRow("Latest Version") = Int32Version
                                                    ' Unlike the file branches, the version collection's
                                                    ' count is used here as it is, with no 1 added.
                                                    drRow("Number of Versions") = allVersions.Count
                                                    ' Version ID keeps the division result without
                                                    ' rounding. For example, 1536 gives 3, and 513 gives
                                                    ' 1.001953125.
                                                    drRow("Version ID") = itemVersion.VersionId / 512
                                                    ' The Author value is cut to the text after its
                                                    ' first "#". For example, "7;#someuser" becomes
                                                    ' "someuser", and a value with no "#" is kept whole.
                                                    Dim strVersion As String = listItem("Author").ToString()
                                                    If strVersion.Contains("#") Then
                                                        strVersion = strVersion.Substring(strVersion.IndexOf("#") + 1)
                                                    End If
                                                    drRow("Created By") = strVersion
                                                    ' Created Date is stored as the field's string form,
                                                    ' without the time zone conversion that Modified
                                                    ' Date gets.
                                                    drRow("Created Date") = listItem("Created").ToString()
                                                    drRow("Modified By") = itemVersion.CreatedBy.User.LoginName
                                                    drRow("Modified Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(itemVersion.Created)
                                                    drRow("Changed Field") = objField.Title
                                                    drRow("Changed Value") = VersionFieldValue(itemVersion, objField)
                                                    _reportTable.Rows.Add(drRow)
                                                    drRow = Nothing
                                                    _reportAdapter.Update(_reportTable)
                                                    If statusShown = False Then
                                                        ReportProgress("Retrieving  " & _reportLabel & " information for '" & listItem.Url & "' in '" & web.Title & "'", 0)
                                                        statusShown = True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' The processed count goes up once for each list item, on top of the increment
                    ' made for each version above.
                    _processedCount = _processedCount + 1
                Next

            End If
        End If
        Exit Sub
ErrorHandler:
        ' The log entry adds the list title and, when a file is being handled, the file's URL
        ' straight after the title. Resume Next then continues after the statement that failed.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListVersionHistoryReportInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url & vbTab & spList.Title & If(obj Is Nothing, "", obj.Url))
        Resume Next

    End Sub

    ''' <summary>
    ''' A field's value in an item version, formatted as the version history rows show it.
    ''' </summary>
    Private Function VersionFieldValue(ByVal version As SPListItemVersion, ByVal field As SPField) As String
        ' The version is read by the field's internal name. A missing value gives an empty string
        ' before any formatting is done.
        Dim value As Object = version(field.InternalName)
        If value Is Nothing Then Return ""
        ' The raw text is formatted first by FormatFieldValue, using the field's type and
        ' definition, and then by FormatColumnValue. Both calls are keyed by the internal name.
        Return FormatColumnValue(field.InternalName, FormatFieldValue(field.InternalName, value.ToString(), field.Type, field, Nothing), Nothing)
    End Function

    Private Sub CollectAuditReport()
        ' Errors are skipped silently, except for the audit event type lookup, which is checked
        ' explicitly below.
        On Error Resume Next

        Dim auditEventType As SPAuditEventType
        ReportProgress("Working on '" + _siteUrl + "'", 0)
        ' The total starts at 1 here, while the other entry points start it at 0.
        _entryCount = 1
        _processedCount = 0

        If _reportScope = 3 Then

            _entryCount = 1
            ' Err is cleared first, so the check below sees only an error raised by
            ' GetAuditEventType.
            Err.Clear()
            auditEventType = CommonFunctions2.GetAuditEventType("Audit Custom Events")
            ' If the event type cannot be resolved, the error is logged with the method's name and
            ' the web URL, and the single-list report stops before anything is written.
            If Err.Number <> 0 Then
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + "Get Audit Event", CStr(Err.Number) + vbTab + Err.Description + vbTab + _currentWeb.Url)
                Exit Sub
            End If
            ' For a single list, the audit entries of the resolved event type are written under
            ' the "Audit Created Items" label.
            WriteAuditEntries(_currentWeb, _currentList, auditEventType, "Audit Created Items")
        Else

            Dim splistCollection As SPListCollection = _currentWeb.Lists
            ' For a whole web, the report counts the matching lists and enumerates them, as the
            ' other entry points do.
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))
            EnumerateLists2(_currentWeb, splistCollection)

        End If

    End Sub

#End Region

#End Region

End Class
