' Writes list-level audit rows (general settings, views, columns, file types, permissions) for one
' SharePoint web into a report store. Each Export/Retrieve driver checks _reportScope: at scope 3
' it reports only _currentList; otherwise it passes _currentWeb.Lists to EnumerateLists2. Every
' Write method builds one DataRow in the shared _reportTable, pushes it with _reportAdapter.Update
' and clears the table, so each row is stored as soon as it is built. Errors go to ErrorLog; most
' methods use Resume Next, so a failing statement is logged and skipped instead of ending the
' report.
Imports System.Data.SqlClient

Imports Microsoft.SharePoint

Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Counts the folder and its sub folders recursively
    ''' </summary>
    ''' <param name="Folder"></param>
    ''' <param name="FolderCount"></param>
    ''' <remarks></remarks>
    Public Sub CountFolders(ByVal Folder As SPFolder, ByRef FolderCount As Integer)
        ' On error the sub logs and exits without resuming, so FolderCount keeps whatever total
        ' the recursion had reached.
        On Error GoTo ErrLine
        ' Names are trimmed and upper-cased, so "Forms", " forms" and "_t" all match. A matching
        ' folder is not counted and its subfolders are never visited. Example: a root holding
        ' Forms plus two folders with one child each gives 1 + 2 + 2 = 5.
        If (Folder.Name.Trim.ToUpper <> "FORMS") And (Folder.Name.Trim.ToUpper <> "_T") And (Folder.Name.Trim.ToUpper <> "_W") Then
            FolderCount = FolderCount + 1
            Dim spSubFolders As SPFolderCollection = Folder.SubFolders
            If Not IsNothing(spSubFolders) Then
                Dim subFolder As SPFolder
                For Each subFolder In spSubFolders
                    ' FolderCount is ByRef, so every recursive call adds to the same caller-owned
                    ' counter.
                    CountFolders(subFolder, FolderCount)
                Next
            End If
        End If
        Exit Sub
ErrLine:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFolderCount()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
    End Sub
    Private Sub ExportLists()
        ' Resume Next means any failure, such as a missing web, silently skips that statement and
        ' the driver carries on.
        On Error Resume Next
        ' Scope 3 reports just the selected list. Any other scope hands the web and its whole list
        ' collection to EnumerateLists2.
        If _reportScope = 3 Then
            WriteListGeneralSettings(_currentWeb, _currentList)
        Else
            Dim colListCol As SPListCollection
            colListCol = _currentWeb.Lists
            EnumerateLists2(_currentWeb, colListCol)
            'Release the Memory
            colListCol = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes exactly one row per call, holding the list's general settings and its owning web.
    ''' </summary>
    Private Sub WriteListGeneralSettings(ByVal objWeb As SPWeb, ByVal objList As SPList)
        On Error GoTo ErrLine
        Dim drListReportInfo As DataRow
        drListReportInfo = _reportTable.NewRow
        Dim statusShown As Boolean


        'initialize
        statusShown = False

        ''''MAP THIS ROW WITH TABLE STRCTURE. 
        drListReportInfo.Item("Web URL") = objWeb.Url
        drListReportInfo.Item("Web Title") = objWeb.Title
        drListReportInfo.Item("Base Template") = objList.BaseTemplate.ToString()
        drListReportInfo.Item("List Name") = objList.Title
        drListReportInfo.Item("Attachments Enabled") = objList.EnableAttachments
        drListReportInfo.Item("Description") = objList.Description
        drListReportInfo.Item("On Quick Launch Bar") = objList.OnQuickLaunch
        ' The column holds the inverse of HasUniqueRoleAssignments as text, so a list with unique
        ' permissions shows "False".
        drListReportInfo.Item("Permission Inheritance") = IIf(Not objList.HasUniqueRoleAssignments, "True", "False")
        drListReportInfo.Item("Versioning Enabled") = objList.EnableVersioning
        drListReportInfo.Item("Minor Versions Enabled") = objList.EnableMinorVersions
        drListReportInfo.Item("Folder Creation Enabled") = objList.EnableFolderCreation
        drListReportInfo.Item("RSS Enabled") = objList.EnableSyndication
        ' VB compares a String to Nothing as if it were "", so an empty alias also counts as no
        ' alias. And evaluates both sides.
        If objList.EmailAlias <> Nothing And objList.CanReceiveEmail = True Then
            drListReportInfo.Item("EMail Enabled") = True
        Else
            drListReportInfo.Item("EMail Enabled") = False
        End If
        drListReportInfo.Item("Major Version Limit") = objList.MajorVersionLimit
        drListReportInfo.Item("Major With Minor Version Limit") = objList.MajorWithMinorVersionsLimit
        drListReportInfo.Item("Unique Role Assignments") = objList.HasUniqueRoleAssignments
        drListReportInfo.Item("Force Check Out") = objList.ForceCheckout
        drListReportInfo.Item("Allow Content Types") = objList.ContentTypesEnabled
        drListReportInfo.Item("Allow Everyone To View Items") = objList.AllowEveryoneViewItems
        ' These three columns get "Yes"/"No" strings, while the flags above are stored as
        ' booleans.
        drListReportInfo.Item("Is Site Assets Library") = IIf(objList.IsSiteAssetsLibrary, "Yes", "No")
        drListReportInfo.Item("Throttling Enabled") = IIf(objList.IsThrottled, "Yes", "No")
        drListReportInfo.Item("Enforce Data Validation") = IIf(objList.EnforceDataValidation, "Yes", "No")

        _reportTable.Rows.Add(drListReportInfo) 'End of MAPPING 
        If Not drListReportInfo Is Nothing Then
            drListReportInfo = Nothing
        End If

        ' Update sends the one new row to the store. Clearing afterwards keeps the table at no
        ' more than one row between writes.
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()

        ' statusShown is local and starts False, so this progress message fires once per call.
        If Not statusShown Then
            ReportProgress("Retrieving " & _reportLabel & " information for '" & objList.Title & "'" & " in '" & objWeb.Title & "'", 0)
            statusShown = True
        End If
        Exit Sub
ErrLine:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListGeneralSettingsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        ' After logging, execution resumes at the statement after the failure. A failed column
        ' assignment still lets the row be added and stored with that column unset.
        Resume Next

    End Sub

    ''' <summary>
    ''' Views driver. It reports the site being worked on first, then picks single-list or whole-web
    ''' enumeration like the other drivers.
    ''' </summary>
    Private Sub RetrieveListViewsReportInfo()
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            WriteListViews(_currentWeb, _currentList)
        Else
            Dim colListCol As SPListCollection

            colListCol = _currentWeb.Lists

            'This function will handle List Reports
            EnumerateLists2(_currentWeb, colListCol)
            'Release the Memory
            colListCol = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Writes one row per view of the list, storing each row immediately.
    ''' </summary>
    Private Sub WriteListViews(ByVal objWeb As SPWeb, ByVal objList As SPList)
        On Error GoTo ErrLine
        Dim colViews As SPViewCollection
        Dim objView As SPView
        Dim drLVRI As DataRow
        colViews = objList.Views
        Dim statusShown As Boolean

        'initialize
        statusShown = False

        For Each objView In colViews
            ' Views with an empty title are skipped. The progress check below still runs for them,
            ' so the message can appear even when no row is written.
            If Not objView.Title.ToString = "" Then
                drLVRI = _reportTable.NewRow

                ''''MAP THIS ROW WITH TABLE STRCTURE. 
                drLVRI.Item("Web URL") = objWeb.Url
                drLVRI.Item("Web Title") = objWeb.Title
                drLVRI.Item("Base Template") = objList.BaseTemplate.ToString()
                drLVRI.Item("List Name") = objList.Title
                drLVRI.Item("View Name") = objView.Title
                drLVRI.Item("View Type") = objView.Type
                drLVRI.Item("Default View") = objView.DefaultView
                ' InlineEdit is a string, and only the exact text "TRUE" counts as enabled.
                drLVRI.Item("Allow Inline Editing") = IIf(objView.InlineEdit = "TRUE", "Enabled", "Disabled")
                drLVRI.Item("Allow Individual Item Checkboxes") = IIf(objView.TabularView, "Enabled", "Disabled")
                drLVRI.Item("Display Items in Batches") = IIf(objView.Paged, "Enabled", "Disabled")
                drLVRI.Item("Number of Items to Display") = objView.RowLimit

                _reportTable.Rows.Add(drLVRI) 'End of MAPPING 
                If Not drLVRI Is Nothing Then
                    drLVRI = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
            End If

            ' Reported on the first loop pass only, because statusShown is set once and never
            ' reset inside this call.
            If Not statusShown Then
                ReportProgress("Retrieving " & _reportLabel & " information for '" & objList.Title & "'" & " in '" & objWeb.Title & "'", 0)
                statusShown = True
            End If
        Next
        colViews = Nothing
        Exit Sub
ErrLine:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListViewsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        ' Resume Next returns into the loop, so one bad view does not stop the remaining views
        ' from being written.
        Resume Next
    End Sub

    ''' <summary>
    ''' Columns driver. For whole-web scope it first stores the number of lists matching
    ''' _listTemplateFilter in _entryCount, then enumerates.
    ''' </summary>
    Private Sub ExportColumns()
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            WriteListColumns(_currentWeb, _currentList)
        Else
            Dim colListCol As SPListCollection

            'Return TotalTargetObjectCount for ListReportCategory
            colListCol = _currentWeb.Lists
            ' The count is computed before enumeration starts, so _entryCount is already set while
            ' the lists are being walked.
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))

            'This function will handle List Reports
            EnumerateLists2(_currentWeb, colListCol)
            'Release the Memory
            colListCol = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Writes one row per field that passes CommonFunctions2.IsProperField2.
    ''' </summary>
    Private Sub WriteListColumns(ByVal objWeb As SPWeb, ByVal objList As SPList)
        On Error GoTo ErrLine
        Dim Field As SPField
        Dim Fieldcollection As SPFieldCollection
        Dim drLCRI As DataRow
        Dim statusShown As Boolean
        Fieldcollection = objList.Fields
        For Each Field In Fieldcollection
            ' statusShown is reset for every field, so the progress message is repeated for each
            ' written field, unlike the once-per-call pattern elsewhere.
            statusShown = False 'initialize
            If CommonFunctions2.IsProperField2(Field) Then

                drLCRI = _reportTable.NewRow

                ''''MAP THIS ROW WITH TABLE STRCTURE. 
                drLCRI.Item("Web URL") = objWeb.Url
                drLCRI.Item("Web Title") = objWeb.Title
                drLCRI.Item("Base Template") = objList.BaseTemplate.ToString()
                drLCRI.Item("List Name") = objList.Title
                ' The SourceId text is checked for the web ID first and then for the list ID; if
                ' neither occurs the column is "Auto". IIf evaluates both branches, so both
                ' Contains checks always run.
                drLCRI.Item("Column Source") = IIf(Field.SourceId.ToString.Contains(objWeb.ID.ToString), "Site Column", IIf(Field.SourceId.ToString.Contains(objList.ID.ToString), "List Column", "Auto"))
                drLCRI.Item("Column Name") = Field.Title
                drLCRI.Item("Type") = Field.Type.ToString
                drLCRI.Item("Description") = Field.Description
                drLCRI.Item("Required") = Field.Required
                drLCRI.Item("Enforce Unique Values") = IIf(Field.EnforceUniqueValues, "Yes", "No")
                drLCRI.Item("Default Value") = Field.DefaultValue
                drLCRI.Item("ReadOnly Field") = IIf(Field.ReadOnlyField, "Yes", "No")
                drLCRI.Item("Version") = Field.Version

                _reportTable.Rows.Add(drLCRI) 'End of MAPPING 
                If Not drLCRI Is Nothing Then
                    drLCRI = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                If Not statusShown Then
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & objList.Title & "'" & " in '" & objWeb.Title & "'", 0)
                    statusShown = True
                End If
            End If
        Next Field
        Exit Sub
ErrLine:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListColumnsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        ' Resume Next continues inside the field loop, so a failing field does not end the list.
        Resume Next
    End Sub
    ''' <summary>
    ''' Retrieve List DocFile Type information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExportFileTypes()
        ' File-type driver. It follows the same pattern as ExportColumns, setting _entryCount from
        ' the template-filtered list count before enumerating.
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            WriteListFileTypes(_currentWeb, _currentList)
        Else
            Dim colListCol As SPListCollection

            'Return TotalTargetObjectCount for ListSiteReports reports
            colListCol = _currentWeb.Lists
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))

            'This function will handle List Reports
            EnumerateLists2(_currentWeb, colListCol)

            'Release the resources 
            colListCol = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Writes the file types of the list with their count and total size
    ''' </summary>
    ''' <param name="objWeb"></param>
    ''' <param name="objList"></param>
    ''' <remarks></remarks>
    Private Sub WriteListFileTypes(ByVal objWeb As SPWeb, ByVal objList As SPList)
        On Error GoTo ErrLine
        ' Cancellation is checked before any folder is walked and again before each row, and
        ' Return ends the report for this list.
        If ShouldCancelCollection() Then Return
        Dim sFileType As String
        Dim oFileTypeList, oFileTypeCount, oFileTypeTotalSize As Collection
        oFileTypeList = New Collection
        oFileTypeCount = New Collection
        oFileTypeTotalSize = New Collection
        Dim oFolder As SPFolder
        ' Libraries are opened by their internal name alone. Other lists are opened under the
        ' "lists/" path.
        If IsLibrary2(objList) Then
            oFolder = objWeb.GetFolder(GetListInternalName2(objList))
        Else
            oFolder = objWeb.GetFolder("lists/" + GetListInternalName2(objList))
        End If

        Dim statusShown, bIsTotFileSize As Boolean
        bIsTotFileSize = IsLibrary2(objList)
        bIsTotFileSize = True

        'Get File Types colletion
        GetFileTypes2(oFolder, oFileTypeList, oFileTypeCount, oFileTypeTotalSize, bIsTotFileSize)
        ' The marquee is switched off only if marquee text was set, once the slow folder walk has
        ' finished.
        If Not String.IsNullOrEmpty(_marqueeText) Then
            TaskRunnerEvents.OnTaskRunnerMarquee(False)
        End If
        statusShown = False

        'Looping file type collection
        Dim drFTRI As DataRow
        ' One row is written per distinct extension. The collection yields the stored values,
        ' which equal their keys, so they can index the other two collections.
        For Each sFileType In oFileTypeList
            If ShouldCancelCollection() Then Return
            drFTRI = _reportTable.NewRow
            drFTRI("Web URL") = objWeb.Url
            drFTRI("Web Title") = objWeb.Title
            drFTRI("Base Template") = objList.BaseTemplate.ToString
            drFTRI("List Name") = objList.Title
            drFTRI("File Type") = sFileType.ToString
            drFTRI("Count") = oFileTypeCount(sFileType)
            ' Bytes are converted to MB and rounded to three decimals via Format. Example: 1572864
            ' bytes / 1048576 = 1.5, which becomes "1.500" and then 1.5.
            If bIsTotFileSize Then
                'Size in MB
                drFTRI("Total Size (in MB)") = CDbl(Format(oFileTypeTotalSize(sFileType) / 1048576, "#.000"))
            End If
            _reportTable.Rows.Add(drFTRI)
            If Not drFTRI Is Nothing Then
                drFTRI = Nothing
            End If

            'dump the row
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If Not statusShown Then
                ReportProgress("Retrieving " & _reportLabel & " information for '" & objList.Title & "'" & " in '" & objWeb.Title & "'", 0)
                statusShown = True
            End If
        Next
        Exit Sub
ErrLine:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListFileTypesReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        ' Resume Next keeps the loop going, so one failing extension does not drop the rest.
        Resume Next
    End Sub
    ''' <summary>
    ''' Get files count and total size  for the folder(Document library)
    ''' </summary>
    ''' <param name="oFolder"></param>
    ''' <param name="oFileTypeList">collection of the file types found</param>
    ''' <param name="oFileTypeCount">collection</param>
    ''' <param name="oFileTypeTotalSize"></param>
    ''' <param name="bIsTotFileSize"></param>
    ''' <remarks></remarks>
    Private Sub GetFileTypes2(ByVal oFolder As SPFolder, ByRef oFileTypeList As Collection, ByRef oFileTypeCount As Collection, ByRef oFileTypeTotalSize As Collection, ByVal bIsTotFileSize As Boolean)
        ' Recursively tallies, per extension, how many files there are and their total bytes. It
        ' adds to the caller's three collections, which all calls share.
        Try
            Dim oFile As SPFile
            Dim nFileSize As Long
            Dim bIsFound As Boolean
            Dim lTotalSize As Long
            Dim s, sFileType As String
            lTotalSize = 0
            ' This name check is case-sensitive, unlike CountFolders. Files in "Forms" are
            ' skipped, but its subfolders are still walked below.
            If oFolder.Name <> "Forms" Then

                For Each oFile In oFolder.Files
                    ' .aspx page files are left out of every tally.
                    If Not oFile.Url.ToLower.EndsWith(".aspx") Then
                        sFileType = oFile.Url
                        ' The extension is the text after the last dot: "Docs/report.v2.docx"
                        ' gives "docx". With no dot InStrRev returns 0, so the whole URL becomes
                        ' the type.
                        sFileType = Mid(sFileType, InStrRev(sFileType, ".") + 1)
                        bIsFound = False
                        Try
                            ' Reading a missing key throws, so bIsFound ends up True only for an
                            ' extension not seen before. VB Collection keys ignore case, so "PDF"
                            ' and "pdf" share one entry, spelled as first seen.
                            s = oFileTypeList(sFileType)
                        Catch ex As Exception
                            bIsFound = True
                        End Try
                        nFileSize = 1
                        If bIsTotFileSize Then
                            ' lTotalSize is reset per file. For a new type it is just this file's
                            ' length.
                            lTotalSize = oFile.Length
                        End If
                        If bIsFound Then
                            oFileTypeList.Add(sFileType, sFileType)
                        Else
                            ' Collection items cannot be replaced in place, so the old count (and
                            ' size below) is read, removed, and re-added with the new value.
                            ' Example: two .pdf files of 100 and 300 bytes end with count 2 and
                            ' size 400.
                            nFileSize = oFileTypeCount(sFileType) + 1
                            oFileTypeCount.Remove(sFileType)
                            If bIsTotFileSize Then
                                lTotalSize = oFileTypeTotalSize(sFileType) + oFile.Length
                                oFileTypeTotalSize.Remove(sFileType)
                            End If

                        End If
                        oFileTypeCount.Add(nFileSize, sFileType)

                        If bIsTotFileSize Then
                            oFileTypeTotalSize.Add(lTotalSize, sFileType)
                        End If
                    End If

                Next

            End If
            'sub folders
            Dim sFolder As SPFolder
            ' Subfolders are walked even when this folder's own files were skipped, and they share
            ' the same collections.
            For Each sFolder In oFolder.SubFolders
                GetFileTypes2(sFolder, oFileTypeList, oFileTypeCount, oFileTypeTotalSize, bIsTotFileSize)
            Next

        Catch ex As Exception
            ' An exception abandons the rest of this folder and its subfolders. The caller's loop
            ' then continues with its next subfolder.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFileTypes()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        End Try
    End Sub


    ''' <summary>
    ''' Permissions driver. At scope 3 it calls WriteListRoleAssignments with False for the selected
    ''' list; otherwise it counts and enumerates like the other drivers.
    ''' </summary>
    Private Sub ExportListPermissions()
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            WriteListRoleAssignments(_currentWeb, _currentList, False)
        Else
            Dim colListCol As SPListCollection

            'Return TotalTargetObjectCount for ListSiteReports reports
            colListCol = _currentWeb.Lists
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))


            'This function will handle List Reports
            EnumerateLists2(_currentWeb, colListCol)
            'Release the resources 
            colListCol = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes permission rows in two passes: group-based rows from the parent web's groups, then
    ''' per-user rows from the parent web's users.
    ''' </summary>
    Private Sub WriteSitePermissions(ByVal objWeb As SPWeb, ByVal objList As SPList)
        On Error GoTo ErrLine2
        Dim sGroupName, sPermissionType As String
        Dim objcolSPGrp As SPGroup
        Dim colSPGroupCol As SPGroupCollection
        Dim objRAC As SPRoleAssignment
        Dim oRoleAssignemnts As SPRoleAssignmentCollection
        Dim objroledf As SPRoleDefinition
        Dim objRDbinds As SPRoleDefinitionBindingCollection
        Dim objUser As SPUser
        Dim colusr As SPUserCollection
        Dim objUserGroup As System.Collections.Generic.List(Of String)
        Dim objGrpName As Object
        Dim objUW As SPWeb
        Dim colSW As SPWebCollection

        ' Returns with nothing written when there is no web or when CommonFunctions2.IsValidUrl
        ' rejects its URL.
        If objWeb Is Nothing Then Exit Sub

        If Not CommonFunctions2.IsValidUrl(objWeb.Url, _isScheduledTask, False, Nothing) Then Exit Sub
        sGroupName = ""
        sPermissionType = ""

        sPermissionType = "SharePoint group"

        ' Groups come from the list's parent web, while rows are labelled with objWeb.
        colSPGroupCol = objList.ParentWeb.Groups
        'groups
        For Each objcolSPGrp In colSPGroupCol
            If ShouldCancelCollection() Then Return
            'get each users in this groups 
            colusr = objcolSPGrp.Users
            If Not colusr Is Nothing And colusr.Count > 0 Then
                For Each objUser In colusr
                    If ShouldCancelCollection() Then Return
                    'check for user
                    oRoleAssignemnts = objList.RoleAssignments
                    ' For groups that have users, matching is done against the list's role
                    ' assignments. The member text must equal the group name exactly, case
                    ' included.
                    For Each objRAC In oRoleAssignemnts
                        If ShouldCancelCollection() Then Return
                        If objcolSPGrp.Name.ToString = objRAC.Member.ToString Then
                            objRDbinds = objRAC.RoleDefinitionBindings
                            For Each objroledf In objRDbinds
                                sGroupName = ""
                                sGroupName = objroledf.Name.ToString
                                ' One row is added per user, per matching assignment and per bound
                                ' role. The user is identified by login name.
                                AddSitePermissionsToTable(objWeb, objList, objUser.LoginName, sPermissionType, sGroupName, objcolSPGrp, False, "")
                            Next
                        End If
                    Next
                Next
                colusr = Nothing
            Else 'User not found at the group Level so Loop in Permessions
                ' For groups with no users, the web's role assignments are searched instead. Rows
                ' get an empty user name.
                oRoleAssignemnts = objWeb.RoleAssignments
                For Each objRAC In oRoleAssignemnts
                    If ShouldCancelCollection() Then Return
                    'get RACname
                    If objcolSPGrp.Name.ToString = objRAC.Member.ToString Then
                        objRDbinds = objRAC.RoleDefinitionBindings
                        For Each objroledf In objRDbinds
                            sGroupName = ""
                            sGroupName = objroledf.Name.ToString
                            AddSitePermissionsToTable(objWeb, objList, "", sPermissionType, sGroupName, objcolSPGrp, False, "")
                        Next
                    End If
                Next
                oRoleAssignemnts = Nothing
            End If
        Next
        colSPGroupCol = Nothing

        ' Second pass: every user of the parent web is matched against the web's role assignments,
        ' and the user is identified by display name.
        colusr = objList.ParentWeb.Users
        sGroupName = ""
        For Each objUser In colusr
            If ShouldCancelCollection() Then Return
            'Check for user permission at group level
            objUserGroup = New System.Collections.Generic.List(Of String)()
            ' GetAccountType2 returns the permission type text and fills objUserGroup, which is
            ' always a fresh list for each user.
            sPermissionType = GetAccountType2(objUser, objUserGroup)
            If objUserGroup.Count = 0 Then
                oRoleAssignemnts = objWeb.RoleAssignments
                For Each objRAC In oRoleAssignemnts
                    If ShouldCancelCollection() Then Return
                    'get RACname
                    If LCase(objUser.LoginName.ToString) = LCase(objRAC.Member.ToString) Then
                        objRDbinds = objRAC.RoleDefinitionBindings
                        For Each objroledf In objRDbinds
                            sGroupName = ""
                            sGroupName = objroledf.Name
                            AddSitePermissionsToTable(objWeb, objList, objUser.Name, sPermissionType, sGroupName, Nothing, True, "")
                        Next
                    End If
                Next
                oRoleAssignemnts = Nothing
            Else
                ' The same direct-assignment rows are repeated once per group name, with that name
                ' passed last. A user in 3 groups gets each matching role 3 times.
                For Each objGrpName In objUserGroup
                    If ShouldCancelCollection() Then Return
                    oRoleAssignemnts = objWeb.RoleAssignments
                    For Each objRAC In oRoleAssignemnts
                        If ShouldCancelCollection() Then Return
                        'get RACname
                        If LCase(objUser.LoginName.ToString) = LCase(objRAC.Member.ToString) Then
                            objRDbinds = objRAC.RoleDefinitionBindings
                            For Each objroledf In objRDbinds
                                sGroupName = ""
                                sGroupName = objroledf.Name
                                AddSitePermissionsToTable(objWeb, objList, objUser.Name, sPermissionType, sGroupName, Nothing, True, objGrpName.ToString)
                            Next
                        End If
                    Next
                Next
                objUserGroup = Nothing
            End If
        Next
        colusr = Nothing

        ' Only at scopes 1 and 2, each subweb visible to the current user is disposed in turn,
        ' with a cancellation check after each.
        If _reportScope = 2 Or _reportScope = 1 Then
            colSW = objWeb.GetSubwebsForCurrentUser
            For Each objUW In colSW
                objUW.Dispose()
                If ShouldCancelCollection() Then Return
            Next
        End If
        Exit Sub
ErrLine2:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        ' Errors are logged under the site category, and execution resumes at the next statement.
        Resume Next
    End Sub

End Class
