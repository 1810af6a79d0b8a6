' Builds the list-level audit report rows (general settings, views, columns and file types) from
' SharePoint lists and saves each row through _reportAdapter as soon as it is built. Each Report*
' method writes a status line, then either handles the single _list when _scopeMode is 3 or passes
' _web.Lists to EnumerateLists2. Each Write* method fills one or more rows of the shared
' _reportTable. It calls Update and then clears the table after every row, so no more than one
' unsaved row is held at a time. The recursive helpers walk folder trees and sum sizes, counts and
' file types. Errors are logged through ErrorLog rather than raised.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Variables declarations"
#End Region

#Region "Get List Size Functions"

    Private Sub AccumulateFolderSize(ByVal oFolder As SPFolder, ByRef iFileCount As Long, ByRef dFileSize As Double)
        On Error GoTo Catch_Folder
        ' This runs once per folder visited, including the starting folder, so iFileCount grows by
        ' the number of files in each folder.
        iFileCount = iFileCount + oFolder.Files.Count
        Dim oFile As SPFile
        Dim oSubFolder As SPFolder

        Dim ver As Integer
        For Each oFile In oFolder.Files
            ' Sizes are added in kilobytes, rounded by Format to two decimals. For example, a
            ' 2048-byte file with one 1024-byte earlier version adds 2.00 + 1.00 = 3 KB to
            ' dFileSize.
            dFileSize = dFileSize + Format(oFile.TotalLength / 1024, "#.00")
            For ver = 0 To oFile.Versions.Count - 1
                dFileSize = dFileSize + Format(oFile.Versions(ver).Size / 1024, "#.00")
            Next
        Next
        For Each oSubFolder In oFolder.SubFolders
            ' Recursion passes the same ByRef totals down, so a single call on a root folder
            ' yields the totals for its whole subtree.
            AccumulateFolderSize(oSubFolder, iFileCount, dFileSize)
        Next
        Exit Sub

Catch_Folder:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListSize()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
    End Sub

#End Region

#Region "Get FolderCount Functions"

    Public Sub CountFolders(ByVal oFolder As SPFolder, ByRef iCount As Integer)
        On Error GoTo _ExitSUB:
        Dim oSubFolder As SPFolder
        Dim oSubFolders As SPFolderCollection
        ' The name is trimmed and upper-cased before the check, so "forms", "_t" and "_w" are
        ' matched in any case. A matching folder is neither counted nor descended into. For
        ' example, a root holding Forms and A, where A holds B, gives a count of 3.
        If oFolder.Name.ToString().Trim().ToUpper() <> "FORMS" And oFolder.Name.ToString().Trim().ToUpper() <> "_T" And oFolder.Name.ToString().Trim().ToUpper() <> "_W" Then
            iCount = iCount + 1
            oSubFolders = oFolder.SubFolders
            If Not IsNothing(oSubFolders) Then
                For Each oSubFolder In oSubFolders
                    CountFolders(oSubFolder, iCount)
                Next
            End If
        End If
        Exit Sub
_ExitSUB:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFolderCount()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Exit Sub
    End Sub
#End Region

#Region "Write Functions"
#Region "List(General Settings)"
    Private Sub ReportListGeneralSettings()
        On Error Resume Next
        WriteGridReportStatus("Working on '" & _siteUrl & "'", 0)


        ' When _scopeMode is 3, only the single list in _list is written. Otherwise the whole list
        ' collection of _web goes to EnumerateLists2. ReportListViews, ReportListColumns and
        ' ReportListFileTypes follow the same pattern.
        If _scopeMode = 3 Then
            WriteListGeneralSettings(_web, _list)
        Else
            Dim oLists As SPListCollection = _web.Lists
            EnumerateLists2(_web, oLists, Nothing, Nothing)
        End If
    End Sub

    Private Sub WriteListGeneralSettings(ByVal _oCurrentWeb As SPWeb, ByVal _oList As SPList)
        On Error GoTo _ExitSub:
        Dim blnProStatus As Boolean = False

        Dim _daRow As DataRow
        _daRow = _reportTable.NewRow

        _daRow.Item("Web URL") = _oCurrentWeb.Url
        _daRow.Item("Web Title") = _oCurrentWeb.Title
        _daRow.Item("Base Template") = _oList.BaseTemplate.ToString
        _daRow.Item("List Name") = _oList.Title
        _daRow.Item("Attachments Enabled") = _oList.EnableAttachments
        _daRow.Item("Description") = _oList.Description
        _daRow.Item("On Quick Launch Bar") = _oList.OnQuickLaunch
        ' The column shows inheritance, which is the inverse of HasUniqueRoleAssignments. A list
        ' with unique permissions therefore shows "False", stored as a string rather than a
        ' Boolean.
        _daRow.Item("Permission Inheritance") = IIf(_oList.HasUniqueRoleAssignments = False, "True", "False") 'Reverse in Display
        _daRow.Item("Versioning Enabled") = _oList.EnableVersioning
        _daRow.Item("Minor Versions Enabled") = _oList.EnableMinorVersions
        _daRow.Item("Folder Creation Enabled") = _oList.EnableFolderCreation
        _daRow.Item("RSS Enabled") = _oList.EnableSyndication

        ' E-mail counts as enabled only when the list both has an alias and reports that it can
        ' receive e-mail.
        If _oList.EmailAlias <> Nothing And _oList.CanReceiveEmail = True Then
            _daRow.Item("EMail Enabled") = True
        Else
            _daRow.Item("EMail Enabled") = False
        End If

        _daRow.Item("Major Version Limit") = _oList.MajorVersionLimit
        _daRow.Item("Major With Minor Version Limit") = _oList.MajorWithMinorVersionsLimit
        _daRow.Item("Unique Role Assignments") = _oList.HasUniqueRoleAssignments
        _daRow.Item("Force Check Out") = _oList.ForceCheckout
        _daRow.Item("Allow Content Types") = _oList.ContentTypesEnabled
        _daRow.Item("Allow Everyone To View Items") = _oList.AllowEveryoneViewItems

        _daRow.Item("Is Site Assets Library") = IIf(_oList.IsSiteAssetsLibrary, "Yes", "No")

        _daRow.Item("Throttling Enabled") = IIf(_oList.IsThrottled, "Yes", "No")
        _daRow.Item("Enforce Data Validation") = IIf(_oList.EnforceDataValidation, "Yes", "No")

        _reportTable.Rows.Add(_daRow)
        If Not _daRow Is Nothing Then
            _daRow = Nothing
        End If
        ' Update pushes the single pending row to the database, and Clear empties the table so the
        ' next call starts with no rows. Without the Clear, the next Update would see the same row
        ' again.
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()

        If blnProStatus = False Then
            WriteGridReportStatus("Retrieving " & _reportLabel & " information for '" & _oList.Title & "' in '" & _oCurrentWeb.Title & "'", 0)
            blnProStatus = True
        End If

        Exit Sub
_ExitSub:
        ' Resume Next goes back to the statement after the one that failed. A property that throws
        ' therefore leaves its column unset, but the row is still added and saved.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListGeneralSettingsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & _oCurrentWeb.Url)
        Resume Next

    End Sub

#End Region

#Region "Views"
    Private Sub ReportListViews()
        On Error Resume Next
        WriteGridReportStatus("Working on '" & _siteUrl & "'", 0)

        If _scopeMode = 3 Then
            WriteListViews(_web, _list)
        Else
            Dim oLists As SPListCollection = _web.Lists
            EnumerateLists2(_web, oLists, Nothing, Nothing)
            oLists = Nothing
        End If


    End Sub
    Private Sub WriteListViews(ByVal _oCurrentWeb As SPWeb, ByVal Alist As SPList)
        On Error GoTo _ExitSub:

        Dim _oview As SPView
        Dim lstViews As SPViewCollection
        lstViews = Alist.Views
        Dim _daRow As DataRow

        For Each _oview In lstViews
            ' Views with an empty title are skipped, so they produce no row.
            If _oview.Title.ToString <> "" Then
                _daRow = _reportTable.NewRow

                _daRow.Item("Web URL") = _oCurrentWeb.Url
                _daRow.Item("Web Title") = _oCurrentWeb.Title
                _daRow.Item("Base Template") = Alist.BaseTemplate.ToString
                _daRow.Item("List Name") = Alist.Title
                _daRow.Item("View Name") = _oview.Title
                _daRow.Item("View Type") = _oview.Type
                _daRow.Item("Default View") = _oview.DefaultView
                ' InlineEdit is a string on SPView, so it is compared against "TRUE" rather than
                ' tested as a Boolean.
                _daRow.Item("Allow Inline Editing") = IIf(_oview.InlineEdit = "TRUE", "Enabled", "Disabled")
                _daRow.Item("Allow Individual Item Checkboxes") = IIf(_oview.TabularView = True, "Enabled", "Disabled")
                _daRow.Item("Display Items in Batches") = IIf(_oview.Paged = True, "Enabled", "Disabled")
                _daRow.Item("Number of Items to Display") = _oview.RowLimit

                _reportTable.Rows.Add(_daRow)
                If Not _daRow Is Nothing Then
                    _daRow = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                Dim blnProStatus As Boolean = False
                If blnProStatus = False Then
                    WriteGridReportStatus("Retrieving " & _reportLabel & " information for '" & Alist.Title & "' in '" & _oCurrentWeb.Title & "'", 0)
                    blnProStatus = True
                End If
            End If
        Next

        lstViews = Nothing

        Exit Sub
_ExitSub:
        ' As in the other Write methods, the error is logged and processing resumes at the next
        ' statement. One bad view property does not stop the remaining views.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListViewsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & _oCurrentWeb.Url)
        Resume Next

    End Sub
#End Region

#Region "Columns"
    Private Sub ReportListColumns()
        On Error Resume Next
        WriteGridReportStatus("Working on '" & _siteUrl & "'", 0)

        If _scopeMode = 3 Then
            WriteListColumns(_web, _list)
        Else
            Dim oLists As SPListCollection = _web.Lists
            EnumerateLists2(_web, oLists, Nothing, Nothing)
            oLists = Nothing
        End If

    End Sub

    Private Sub WriteListColumns(ByVal oCurrentWeb As SPWeb, ByVal Alist As SPList)
        On Error GoTo _ExitSub:
        Dim _oField As SPField
        Dim _ocolFields As SPFieldCollection
        Dim _daRow As DataRow
        Dim blnProStatus As Boolean = False

        _ocolFields = Alist.Fields
        For Each _oField In _ocolFields
            ' Only fields that CommonFunctions2.IsProperField2 accepts get a row, so a list's
            ' internal fields can be filtered out.
            If CommonFunctions2.IsProperField2(_oField) = True Then
                _daRow = _reportTable.NewRow
                _daRow.Item("Web URL") = oCurrentWeb.Url
                _daRow.Item("Web Title") = oCurrentWeb.Title
                _daRow.Item("Base Template") = Alist.BaseTemplate.ToString
                _daRow.Item("List Name") = Alist.Title

                'Column Source
                If _oField.SourceId.ToString.Contains(oCurrentWeb.ID.ToString) Then
                    _daRow.Item("Column Source") = "Site Column"
                ElseIf _oField.SourceId.ToString.Contains(Alist.ID.ToString) Then
                    _daRow.Item("Column Source") = "List Column"
                Else
                    _daRow.Item("Column Source") = "Auto"
                End If

                _daRow.Item("Column Name") = _oField.Title
                _daRow.Item("Type") = _oField.Type.ToString
                _daRow.Item("Description") = _oField.Description
                _daRow.Item("Required") = _oField.Required
                _daRow.Item("Enforce Unique Values") = IIf(_oField.EnforceUniqueValues = True, "Yes", "No")
                _daRow.Item("Default Value") = _oField.DefaultValue
                _daRow.Item("ReadOnly Field") = IIf(_oField.ReadOnlyField = True, "Yes", "No")
                _daRow.Item("Version") = _oField.Version

                _reportTable.Rows.Add(_daRow)
                If Not _daRow Is Nothing Then
                    _daRow = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                ' The flag is set after the first written field, so the status message appears at
                ' most once per list, not once per column.
                If blnProStatus = False Then
                    WriteGridReportStatus("Retrieving " & _reportLabel & " information for '" & Alist.Title & "' in '" & oCurrentWeb.Title & "'", 0)
                    blnProStatus = True
                End If
            End If
        Next


        _ocolFields = Nothing
        Exit Sub
_ExitSub:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListColumnsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oCurrentWeb.Url)
        Resume Next
    End Sub
#End Region

#Region "File Types"
    Private Sub ReportListFileTypes()
        On Error Resume Next
        WriteGridReportStatus("Working on '" & _siteUrl & "'", 0)


        If _scopeMode = 3 Then
            WriteListFileTypes(_web, _list)
        Else
            Dim oLists As SPListCollection = _web.Lists
            EnumerateLists2(_web, oLists, Nothing, Nothing)
            oLists = Nothing
        End If

    End Sub

    Private Sub WriteListFileTypes(ByVal oCurrentWeb As SPWeb, ByVal oList As SPList)
        On Error GoTo _ExitSub:

        ' The abort check runs before any folder walk and again before each row. A cancelled
        ' report therefore stops between rows, and rows already saved stay in the database.
        If IsReportAborted() Then Exit Sub

        Dim oFileTypes As Collection = New Collection()
        Dim oFileTypeCount As Collection = New Collection()
        Dim oFileTypeTotalSize As Collection = New Collection()

        Dim oFolder As SPFolder
        ' Libraries are reached by their internal name directly under the web. Other lists are
        ' reached under the "lists/" path.
        If IsLibrary2(oList) Then
            oFolder = oCurrentWeb.GetFolder(GetListInternalName2(oList))
        Else
            oFolder = oCurrentWeb.GetFolder("lists" & "/" & GetListInternalName2(oList))
        End If

        Dim blnProStatus As Boolean = False

        Dim Files As Boolean = IsLibrary2(oList)
        ' Files ends up True whatever IsLibrary2 returned, so sizes are always collected and the
        ' size column below is always filled.
        Files = True

        ' The three collections are filled in parallel and keyed by extension. oFileTypes lists
        ' each extension once, while the other two hold the running count and byte total for that
        ' key.
        CollectFileTypes(oFolder, oFileTypes, oFileTypeCount, oFileTypeTotalSize, Files)

        Dim oFileType As String
        Dim dr As DataRow
        For Each oFileType In oFileTypes

            If IsReportAborted() Then
                Exit Sub
            End If

            dr = _reportTable.NewRow
            dr.Item("Web URL") = oCurrentWeb.Url
            dr.Item("Web Title") = oCurrentWeb.Title
            dr.Item("Base Template") = oList.BaseTemplate.ToString

            dr.Item("List Name") = oList.Title

            dr.Item("File Type") = oFileType.ToString

            dr.Item("Count") = oFileTypeCount(oFileType)
            If Files Then

                ' Bytes are converted to megabytes and rounded to three decimals. For example,
                ' 5242880 bytes / 1048576 gives 5, formatted as "5.000" and stored as 5.0.
                dr.Item("Total Size (in MB)") = CDbl(Format(oFileTypeTotalSize(oFileType) / 1048576, "#.000"))
            End If
            _reportTable.Rows.Add(dr)
            If Not dr Is Nothing Then
                dr = Nothing
            End If

            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            If blnProStatus = False Then
                WriteGridReportStatus("Retrieving " & _reportLabel & " information for '" & oList.Title & "' in '" & oCurrentWeb.Title & "'", 0)
                blnProStatus = True
            End If
        Next

        Exit Sub
_ExitSub:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListFileTypesReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oCurrentWeb.Url)
        Resume Next

    End Sub

    Private Sub CollectFileTypes(ByVal folder As SPFolder, ByRef FileTypes As Collection, ByRef Count As Collection, ByRef TotalFileSize As Collection, ByVal includeFileSize As Boolean)
        Try
            Dim fileSizeData As Long = 0
            ' This name test is case-sensitive and exact, unlike the one in CountFolders. Files
            ' directly in a "Forms" folder are skipped, but its subfolders are still visited by
            ' the loop below.
            If folder.Name <> "Forms" Then

                For Each File As SPFile In folder.Files
                    If Not File.Url.ToLower.EndsWith(".aspx") Then
                        Dim extension As String = File.Url
                        ' InStrRev finds the last dot, so "Docs/report.final.docx" yields "docx".
                        ' A URL with no dot makes InStrRev return 0, and Mid then returns the
                        ' whole URL as the "extension".
                        extension = Mid(extension, InStrRev(extension, ".") + 1)
                        Dim NotAdded As Boolean = False
                        Dim countData As String

                        Try
                            ' Reading a missing key from a VB Collection throws, so the exception
                            ' is used as the test for whether the extension has been seen before.
                            countData = FileTypes(extension)
                        Catch ex As Exception
                            NotAdded = True
                        End Try

                        Dim fileCount As Long = 1

                        If includeFileSize Then
                            fileSizeData = File.Length
                        End If

                        If NotAdded Then
                            FileTypes.Add(extension, extension)
                        Else
                            ' A VB Collection item cannot be replaced, so the old count and size
                            ' are removed and re-added under the same key. For example, a second
                            ' .pdf of 300 bytes after one of 200 leaves a count of 2 and a size of
                            ' 500.
                            fileCount = Count(extension) + 1
                            Count.Remove(extension)

                            If includeFileSize Then
                                fileSizeData = TotalFileSize(extension) + File.Length
                                TotalFileSize.Remove(extension)
                            End If
                        End If

                        Count.Add(fileCount, extension)
                        If includeFileSize Then
                            TotalFileSize.Add(fileSizeData, extension)
                        End If
                    End If
                Next
            End If

            ' Subfolders share the same collections, so a call on the list's root folder gathers
            ' totals for every level. An exception in one folder is caught and logged, which skips
            ' the rest of that folder and its subfolders.
            For Each SPfolder1 As SPFolder In folder.SubFolders
                CollectFileTypes(SPfolder1, FileTypes, Count, TotalFileSize, includeFileSize)
            Next
        Catch eW As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFileTypes()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        End Try

    End Sub

#End Region

#Region "Folder Structure"
    Private Sub ReportFolderStructure()
        On Error Resume Next
        Dim oLists As SPListCollection
        If _scopeMode = 3 Then
            ' For a single list, the folder-structure report goes through WriteListRoleAssignments
            ' with False as its third argument. For a whole web, it goes through EnumerateLists2
            ' like the other reports.
            WriteListRoleAssignments(_web, _list, False)
        Else
            oLists = _web.Lists
            EnumerateLists2(_web, oLists, Nothing, Nothing)
            oLists = Nothing
        End If
    End Sub
#End Region

#End Region
End Class
