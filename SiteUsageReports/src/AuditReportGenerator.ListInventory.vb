' Writes SharePoint list reports into a database through the shared _reportTable and
' _reportAdapter. There are three kinds: a per-list inventory with one row per permission level
' and member, a per-item inventory with the same layout for each item, and a per-list summary of
' counts, sizes and dates. ProcessWeb and ProcessLists reset the shared counters; when
' _reportScope is 3 they handle only _currentList in _currentWeb, otherwise they hand the web's
' lists to EnumerateLists2. Each row is added, pushed with _reportAdapter.Update and cleared at
' once, so the table holds at most one row between writes. The inventory methods poll
' ShouldCancelCollection between steps, and failures are logged through ErrorLog or skipped rather
' than raised.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    'It will collect the data based on file types
    'It will also take files which have no file extension
    ''' <summary>
    ''' This function generates the full string for file type column
    ''' </summary>
    ''' <param name="objItems">SPItemcollection</param>
    ''' <param name="strDefaultViewUrl">Default view URL of the list, used for logging</param>
    ''' <returns>Returns the file type</returns>
    ''' <remarks></remarks>
    Private Function BuildFileTypeSummary(ByVal objItems As SPListItemCollection, ByVal strDefaultViewUrl As String) As String
        ' Stays Nothing if the outer Catch runs, and the function then returns Nothing, which
        ' SaveListInventory checks for.
        Dim fileTypes As String
        Try
            fileTypes = ""
            Dim cntTypeFound As Integer = 0
            Dim typeList As New List(Of String)()
            ' First pass collects each distinct non-empty File_x0020_Type value in first-seen
            ' order. Matching uses default string equality, so "DOCX" and "docx" become two
            ' entries.
            For Each lstItem As SPListItem In objItems
                If (lstItem("File_x0020_Type") IsNot Nothing AndAlso lstItem("File_x0020_Type").ToString() <> "" AndAlso (Not typeList.Contains(lstItem("File_x0020_Type").ToString()))) Then
                    typeList.Add(lstItem("File_x0020_Type").ToString())
                End If
            Next
            ' Second pass rescans the whole collection once per type, so the work grows with types
            ' times items.
            If (typeList.Count <> 0) Then
                For Each lstItem As String In typeList
                    Try
                        ' A failure while counting one type is logged and that type is left out of
                        ' the string. Its items then fall into Others, because their count never
                        ' reaches cntTypeFound.
                        If (lstItem IsNot Nothing) Then
                            Dim cntIn As Integer = 0
                            If (Not objItems Is Nothing) Then
                                For Each lstTypeItem As SPListItem In objItems
                                    ' Only file objects are counted. Folders, and files whose type
                                    ' field is empty, are never added to cntTypeFound and so end
                                    ' up in Others.
                                    If (lstTypeItem.FileSystemObjectType = SPFileSystemObjectType.File AndAlso lstTypeItem("File_x0020_Type") IsNot Nothing AndAlso lstTypeItem("File_x0020_Type").ToString() = lstItem) Then
                                        cntIn += 1
                                    End If
                                Next
                            End If
                            ' Each entry ends with "; ", so the string has a trailing separator
                            ' when no Others part follows.
                            fileTypes += lstItem + ": " + cntIn.ToString + "; "
                            cntTypeFound += cntIn
                            cntIn = 0
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getListItemFileTypes()", "Enumerate Types", ex.Message + vbTab + strDefaultViewUrl)
                    End Try
                Next
            End If
            ' Others is the item count minus all typed files. For example, 10 items made of 4
            ' docx, 3 pdf, 2 folders and 1 untyped file give "docx: 4; pdf: 3; Others: 3". With no
            ' remainder the string stays "docx: 4; pdf: 3; ".
            If objItems.Count <> 0 AndAlso objItems.Count - cntTypeFound <> 0 Then
                fileTypes += "Others: " + (objItems.Count - cntTypeFound).ToString
            End If
            Return fileTypes
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getListItemFileTypes()", ex.Message + vbTab + strDefaultViewUrl)
        End Try
    End Function

    ''' <summary>
    ''' Writes one row for every pair of permission level and member on the list, repeating the
    ''' list's own details on each row. A list with no role assignments writes nothing.
    ''' </summary>
    Private Sub SaveListInventory(ByVal objWeb As SPWeb, ByVal objList As SPList)
        ' Logged before the Try, so an exception reading DefaultViewUrl here leaves the Sub
        ' uncaught.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()", "Inwrite-" & objList.DefaultViewUrl)
        Dim dtViewCreationDate As DateTime = Now
        ' Holds objWeb.Url once set below and is only used as log context.
        Dim strListTitle As String = String.Empty
        Dim strDefaultViewUrl As String = String.Empty
        Dim strDescription As String = String.Empty
        Try
            If ShouldCancelCollection() Then
                Exit Sub
            End If
            Dim dr As DataRow
            Dim colCnt As Short = 0
            ' The column count is read from the list's schema XML rather than the field
            ' collection. Only fields carrying a UserSelectionMode attribute feed either count.
            Dim schemaElement As XElement = XElement.Parse(objList.SchemaXml)
            Dim lstCollUserFields = From elm In schemaElement.Elements("Fields").Elements()
                                    Where elm.Attribute("UserSelectionMode") IsNot Nothing
                                    Select elm

            ' First count keeps those fields unless Hidden is exactly "TRUE"; any other value, or
            ' no attribute at all, counts as visible.
            Dim userFieldsList = From elm In lstCollUserFields.ToList()
                                 Where elm.Attribute("Hidden") Is Nothing OrElse elm.Attribute("Hidden").Value <> "TRUE"
                                 Select elm

            Dim listCollList = From elm In schemaElement.Element("Fields").Elements()
                               Where elm.Attribute("UserSelectionMode") IsNot Nothing
                               Select elm

            ' Second count narrows the same fields to those having any ShowIn* attribute, then
            ' keeps those where at least one of them is "TRUE". AndAlso binds tighter than OrElse,
            ' so each attribute is tested as its own pair.
            Dim listSummaryList = From elm In listCollList.ToList()
                                  Where elm.Attribute("ShowInViewForms") IsNot Nothing OrElse elm.Attribute("ShowInNewForm") IsNot Nothing OrElse elm.Attribute("ShowInEditForm") IsNot Nothing OrElse elm.Attribute("ShowInVersionHistory") IsNot Nothing
                                  Select elm

            Dim formsCollList = From elm1 In listSummaryList.ToList()
                                Where elm1.Attribute("ShowInViewForms") IsNot Nothing AndAlso elm1.Attribute("ShowInViewForms").Value = "TRUE" OrElse elm1.Attribute("ShowInNewForm") IsNot Nothing AndAlso elm1.Attribute("ShowInNewForm").Value = "TRUE" OrElse elm1.Attribute("ShowInEditForm") IsNot Nothing AndAlso elm1.Attribute("ShowInEditForm").Value = "TRUE" OrElse elm1.Attribute("ShowInVersionHistory") IsNot Nothing AndAlso elm1.Attribute("ShowInVersionHistory").Value = "TRUE"
                                Select elm1

            ' Hidden fields are dropped here too. A field passing both filters is counted once in
            ' each, so it adds 2 to colCnt.
            Dim visibleFormsList = From elm In formsCollList.ToList()
                                   Where elm.Attribute("Hidden") Is Nothing OrElse elm.Attribute("Hidden").Value <> "TRUE"
                                   Select elm

            ' CShort overflows past 32767, and the outer Catch then logs and skips the whole list.
            colCnt += CShort(userFieldsList.Count())
            colCnt += CShort(visibleFormsList.Count())
            strListTitle = objWeb.Url
            strDefaultViewUrl = objList.DefaultViewUrl

            ' The template name and file-type string are worked out once per list and reused on
            ' every row below.
            Dim strListType As String = GetListTemplateName(objList.BaseTemplate)
            Dim strListFileType As String = BuildFileTypeSummary(objList.Items, strDefaultViewUrl)
            Dim usersortedlist As New Dictionary(Of String, List(Of String))
            Dim usercollList As New List(Of String)
            Dim groupuserList As New List(Of String)
            Dim tempPermissionName As String = String.Empty
            Dim tempPerLevel As String = String.Empty

            ' Inverts the assignments: usersortedlist maps each member name to its role names, and
            ' usercollList gathers the distinct role names in first-seen order.
            For Each roleAssignment As SPRoleAssignment In objList.RoleAssignments
                If (ShouldCancelCollection()) Then
                    Exit Sub
                End If
                Dim groupuserNamesort As New List(Of String)
                For Each roleDefinitionBinding As SPRoleDefinition In roleAssignment.RoleDefinitionBindings
                    If Not usercollList.Contains(roleDefinitionBinding.Name) Then
                        usercollList.Add(roleDefinitionBinding.Name)
                    End If
                    groupuserNamesort.Add(roleDefinitionBinding.Name)
                Next
                ' Dictionary.Add throws on a member name seen twice. The outer Catch logs this,
                ' and no rows are written for the list.
                usersortedlist.Add(roleAssignment.Member.Name, groupuserNamesort)
            Next

            ' For each role name, collects every member holding it. A member with two roles, such
            ' as Read and Contribute, yields two rows.
            For Each permissionLevel As String In usercollList
                groupuserList.Clear()
                Try
                    For Each memberLevels As KeyValuePair(Of String, List(Of String)) In usersortedlist
                        If memberLevels.Value.Contains(permissionLevel) Then
                            groupuserList.Add(memberLevels.Key)
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()", ex.Message, strListTitle)
                End Try

                ' statusShown is reset per permission level, so progress is reported once for each
                ' level that has at least one row written.
                Dim cntInner As Integer = 0
                Dim statusShown As Boolean = False
                For Each memberName As String In groupuserList
                    Try
                        If (ShouldCancelCollection()) Then
                            Exit Sub
                        End If
                        dr = Nothing
                        dr = _reportTable.NewRow()
                        dr("List Title") = objList.Title
                        ' The default view URL is server-relative, so it is appended to the web
                        ' URL to form the full link.
                        dr("List URL") = objWeb.Url & objList.DefaultViewUrl
                        dr("Created Date") = objList.Created
                        dr("Modified Date") = objList.LastItemModifiedDate
                        dr("Description") = objList.Description
                        dr("List Template") = strListType
                        dr("Base Type") = objList.BaseType
                        dr("Number of List Items") = objList.ItemCount
                        If objList.HasUniqueRoleAssignments Then
                            dr("Permission Type") = "Unique"
                        Else
                            dr("Permission Type") = "Inherited"
                        End If
                        dr("Permission Level") = permissionLevel
                        dr("Groups/Users") = memberName
                        ' Two spaces stand in when BuildFileTypeSummary returned Nothing.
                        If (strListFileType IsNot Nothing) Then
                            dr("File Type") = strListFileType
                        Else
                            dr("File Type") = "  "
                        End If

                        dr("Number of Columns") = colCnt
                        ' Update writes the single new row, and Clear removes it from the table so
                        ' the next Update sends only the next row. A failing write is logged and
                        ' the loop moves on to the next member.
                        _reportTable.Rows.Add(dr)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        If Not statusShown Then
                            Me.ReportProgress("Retrieving details from '" & objList.DefaultViewUrl & "'", 0)
                            statusShown = True
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()- Adding to Database", ex.Message, strDefaultViewUrl)
                    End Try
                Next
            Next
            ' The collections are local, so clearing them only drops references before the Sub
            ' ends.
            usersortedlist.Clear()
            usercollList.Clear()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()", ex.Message, strListTitle)
        End Try
    End Sub

    Private Sub ProcessWeb()
        ' Any failing statement is skipped silently, including a failure from the Sub it calls.
        On Error Resume Next
        _entryCount = 0
        _processedCount = 0
        ' Scope 3 reports on the items of the single current list; other scopes go through
        ' EnumerateLists2 for every list of the web.
        If _reportScope = 3 Then
            If ShouldCancelCollection() Then
                Exit Sub
            End If
            SaveListItemInventory(_currentWeb, _currentList)
        Else
            Dim listCollection As SPListCollection = _currentWeb.Lists
            EnumerateLists2(_currentWeb, listCollection)
            listCollection = Nothing
        End If

    End Sub

    ''' <summary>
    ''' This method will write the list item inventory info into database
    ''' </summary>
    ''' <param name="objList"></param>
    ''' <param name="mTargetWeb"></param>
    ''' <remarks></remarks>
    Private Sub SaveListItemInventory(ByVal mTargetWeb As SPWeb, ByVal objList As SPList)
        Dim strListItemInfo As String
        Dim strListItemUrl As String = mTargetWeb.Url
        strListItemInfo = ""
        ' Reading Items pulls the full item collection once; the loop below walks it.
        Dim spListItemCollection As SPListItemCollection = objList.Items
        Dim spListItem As SPListItem
        Dim strListItemName, strCreatedBy, strCreated, strEditor, strModifiedDate, strFolderPath As String
        Dim fileSizeInMb As String = ""
        Dim fileType As String = ""
        Try
            If (ShouldCancelCollection()) Then
                Exit Sub
            End If
            If spListItemCollection.Count <> 0 Then
                For Each spListItem In spListItemCollection
                    Try
                        If (ShouldCancelCollection()) Then
                            Exit Sub
                        End If
                        fileSizeInMb = ""
                        strListItemName = ""
                        strCreatedBy = ""
                        strCreated = ""
                        strEditor = ""
                        strModifiedDate = ""
                        strFolderPath = ""
                        fileType = ""
                        ' Libraries take the file URL, file name and size. Other lists build the
                        ' URL as list title plus item title and leave size and type empty.
                        If IsLibrary2(objList) Then
                            strListItemInfo = spListItem.File.Url
                            strListItemName = spListItem.Name
                            If spListItem.File.Exists = True Then
                                ' Bytes become MB rounded to three places, then pass through CDbl,
                                ' which drops trailing zeros. For example, 2,621,440 bytes gives
                                ' 2.5, "2.500", then "2.5".
                                fileSizeInMb = CStr(CDbl(Format(spListItem.File.TotalLength / 1048576, "#.000")))
                            End If
                            If spListItem("File_x0020_Type") IsNot Nothing AndAlso spListItem("File_x0020_Type").ToString() <> "" Then
                                fileType = spListItem("File_x0020_Type").ToString()
                            End If
                        Else
                            strListItemInfo = objList.Title + "/" + spListItem.Title
                            ' For non-library items, files use Title and folders use Name. Other
                            ' object types keep the empty name.
                            If spListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                strListItemName = spListItem.Title
                            ElseIf spListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                strListItemName = spListItem.Name
                            End If
                        End If
                        If (ShouldCancelCollection()) Then
                            Exit Sub
                        End If

                        ' Lookup-style values of the form "id;#value" keep the text after the
                        ' first '#', so "12;#sites/a/Docs/Sub" becomes "sites/a/Docs/Sub". A null
                        ' FileDirRef throws here and the item is logged and skipped.
                        strFolderPath = spListItem("FileDirRef").ToString()
                        If (strFolderPath.Contains(";#")) Then
                            strFolderPath = strFolderPath.Substring(strFolderPath.IndexOf("#") + 1)
                        End If

                        ' Fresh collections per item keep one item's members from leaking into the
                        ' next item's rows.
                        Dim usersortedlist As New Dictionary(Of String, List(Of String))
                        Dim usercollList As New List(Of String)
                        Dim groupuserList As New List(Of String)
                        Dim tempPermissionName As String = String.Empty
                        Dim tempPerLevel As String = String.Empty
                        For Each roleAssignment As SPRoleAssignment In spListItem.RoleAssignments
                            Dim groupuserNamesort As New List(Of String)
                            If (ShouldCancelCollection()) Then
                                Exit Sub
                            End If
                            For Each roleDefinitionBinding As SPRoleDefinition In roleAssignment.RoleDefinitionBindings
                                If Not usercollList.Contains(roleDefinitionBinding.Name) Then
                                    usercollList.Add(roleDefinitionBinding.Name)
                                End If
                                groupuserNamesort.Add(roleDefinitionBinding.Name)
                            Next
                            ' A member name repeated within one item throws here and skips only
                            ' that item.
                            usersortedlist.Add(roleAssignment.Member.Name, groupuserNamesort)
                        Next

                        For Each permissionLevel As String In usercollList
                            groupuserList.Clear()
                            For Each memberLevels As KeyValuePair(Of String, List(Of String)) In usersortedlist
                                If memberLevels.Value.Contains(permissionLevel) Then
                                    groupuserList.Add(memberLevels.Key)
                                End If
                            Next

                            ' Reset per permission level, so progress is reported once per level
                            ' of each item.
                            Dim statusShown As Boolean = False
                            For Each memberName As String In groupuserList
                                Try
                                    If (ShouldCancelCollection()) Then
                                        Exit Sub
                                    End If
                                    Dim drListItemInfo As DataRow
                                    drListItemInfo = Nothing
                                    drListItemInfo = _reportTable.NewRow()
                                    drListItemInfo("List Name") = objList.Title
                                    drListItemInfo("List Item URL") = strListItemInfo
                                    drListItemInfo("List Item ID") = spListItem("ID").ToString()
                                    drListItemInfo("List Item Title") = strListItemName
                                    ' Keeps the text after the first '#', so "7;#Owner" gives
                                    ' "Owner". With no '#', InStr returns 0 and Mid returns the
                                    ' whole value.
                                    drListItemInfo("Author") = Mid(spListItem("Author").ToString, InStr(spListItem("Author").ToString, "#") + 1)
                                    drListItemInfo("Created Date") = spListItem("Created")
                                    drListItemInfo("Editor") = Mid(spListItem("Editor").ToString, InStr(spListItem("Editor").ToString, "#") + 1)
                                    drListItemInfo("Modified Date") = spListItem("Modified")
                                    If (spListItem.HasUniqueRoleAssignments) Then
                                        drListItemInfo("Permission Type") = "Unique"
                                    Else
                                        drListItemInfo("Permission Type") = "Inherited"
                                    End If

                                    drListItemInfo("Permission Level") = permissionLevel
                                    drListItemInfo("Groups/Users") = memberName
                                    drListItemInfo("File Directory") = strFolderPath
                                    drListItemInfo("File Type") = fileType
                                    drListItemInfo("Version") = spListItem("_UIVersionString").ToString()
                                    ' The size column is filled only for libraries and stays
                                    ' DBNull for other lists.
                                    If IsLibrary2(objList) Then
                                        drListItemInfo("File Size (in MB)") = fileSizeInMb
                                    End If
                                    ' Same one-row add, Update and Clear cycle as the list
                                    ' inventory. A failed write is logged with the item URL and
                                    ' the next member is tried.
                                    _reportTable.Rows.Add(drListItemInfo)
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                    If Not statusShown Then
                                        Me.ReportProgress("Retrieving details for '" & objList.DefaultViewUrl & "'", 0)
                                        statusShown = True
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemInventoryInfoIntoDB()-Adding to Database", ex.Message + vbTab + strListItemInfo)
                                End Try
                            Next
                        Next
                        usersortedlist.Clear()
                        usercollList.Clear()
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemInventoryInfoIntoDB()", " List Item", ex.Message + vbTab + strListItemUrl)
                    End Try
                Next
                strListItemInfo = ""

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemInventoryInfoIntoDB()", ex.Message + vbTab + strListItemUrl)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the shared counters and reports the site before writing summaries. Scope 3 summarises
    ''' only the current list; other scopes pass every list of the web to EnumerateLists2.
    ''' </summary>
    Private Sub ProcessLists()
        On Error Resume Next
        Me._entryCount = 0
        Me._processedCount = 0
        Me.ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            SaveListSummary(_currentWeb, _currentList)
        Else
            Dim listCollection As SPListCollection = _currentWeb.Lists
            EnumerateLists2(_currentWeb, listCollection)
        End If

    End Sub

    ''' <summary>
    ''' Writes one summary row per list with counts, size and local-time dates.
    ''' </summary>
    Private Sub SaveListSummary(ByVal mTargetWeb As SPWeb, ByVal objList As SPList)
        Dim newFiles As Long
        ' Each failing statement is logged by ErrHand, and Resume Next continues with the
        ' following statement. A row can therefore still be written with some columns left unset.
        On Error GoTo ErrHand
        Dim targetFolder As SPFolder
        Dim sizeInKB As Long
        Dim statusShown As Boolean
        Dim listName As String
        Dim selectedList As String = _siteUrl

        listName = objList.Title
        ' Counts lists handled since the last reset in ProcessLists or ProcessWeb.
        _processedCount = _processedCount + 1
        If Not String.IsNullOrEmpty(_marqueeText) Then
            TaskRunnerEvents.OnTaskRunnerMarquee(False)
        End If
        ' Scope 3 reads the folder at _folderPath. Otherwise the folder is found by the list's
        ' internal name, directly for libraries and under "lists/" for other lists.
        If _reportScope = 3 Then
            targetFolder = mTargetWeb.GetFolder(_folderPath)
        Else
            If IsLibrary2(objList) Then
                targetFolder = mTargetWeb.GetFolder(GetListInternalName2(objList))
            Else
                targetFolder = mTargetWeb.GetFolder("lists/" & GetListInternalName2(objList))
            End If
        End If
        Dim dr As DataRow
        Dim sizeInMB As Double
        CountFolders(targetFolder, newFiles)
        sizeInKB = 0
        sizeInMB = 0
        ' Note the argument order: sizeInKB receives the number of folders visited, and sizeInMB
        ' receives the total size in KB.
        AccumulateFolderSize(targetFolder, sizeInKB, sizeInMB)

        statusShown = False
        dr = _reportTable.NewRow()

        dr("Web URL") = mTargetWeb.Url
        dr("Web Title") = mTargetWeb.Title

        dr("Base Template") = objList.BaseTemplate.ToString()
        dr("List Name") = listName
        dr("Number of Columns") = GetColCount(objList)
        dr("Number of Users") = GetUserCount2(objList)
        If IsLibrary2(objList) Then
            ' One is subtracted from the CountFolders result, and any result of 1 or less is
            ' reported as 0. Folder and size columns are filled only for libraries.
            dr("Number of Folders") = IIf(newFiles > 1, newFiles - 1, 0)
            ' The KB total is divided by 1024 and rounded to two places, so 3072 KB is reported as
            ' 3.
            dr("List Size (in MB)") = CDbl(Format(sizeInMB / 1024, "#.00"))
        End If
        dr("Number of Items") = objList.Items.Count
        dr("Author") = objList.Author.Name
        ' The stored times are converted to the parent web's regional time zone before writing.
        dr("Created Date") = objList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(objList.Created)
        dr("Last Modified Date") = objList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(objList.LastItemModifiedDate)
        dr("Last Item Deleted Date") = objList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(objList.LastItemDeletedDate)
        If _reportScope = 3 Then
            ReportProgress("Retrieving " & _reportLabel & " information for '" & objList.Title & "' in '" & mTargetWeb.Title & "'", 0)
        End If

        _reportTable.Rows.Add(dr)
        _reportAdapter.Update(_reportTable)
        If dr IsNot Nothing Then dr = Nothing
        _reportTable.Rows.Clear()
        ' statusShown is always False at this point, so progress is reported on every call, which
        ' makes two reports when the scope is 3.
        If Not statusShown Then
            ReportProgress("Retrieving " & _reportLabel & " information for '" & objList.Title & "' in '" & mTargetWeb.Title & "'", 0)
            statusShown = True
        End If

        Exit Sub

ErrHand:
        ' Err.Number and Err.Description are logged with the web URL before execution resumes.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListSummaryReportInfoIntoDB()", CStr(Err.Number) + vbTab + Err.Description + vbTab + mTargetWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Recursively walks a folder tree, adding 1 to iFiles for each folder including the first one,
    ''' and adding file sizes in KB to iSize.
    ''' </summary>
    Private Sub AccumulateFolderSize(ByVal folder As SPFolder, ByRef iFiles As Long, ByRef iSize As Double)
        On Error GoTo ErrHand
        iFiles = iFiles + 1
        Dim sFile As SPFile, sFolder As SPFolder
        For Each sFile In folder.Files
            ' Each file's size and each of its versions' sizes are rounded to two places in KB
            ' before summing. For example, a 1536-byte file with one 512-byte version adds 1.50 +
            ' 0.50 = 2.00.
            iSize = iSize + CDbl(Format(sFile.TotalLength / 1024, "#.00"))
            For V As Integer = 0 To sFile.Versions.Count - 1
                iSize = iSize + CDbl(Format(sFile.Versions(V).Size / 1024, "#.00"))
            Next V
        Next
        For Each sFolder In folder.SubFolders
            ' Both running totals are passed ByRef, so every level of the recursion adds to the
            ' same variables.
            AccumulateFolderSize(sFolder, iFiles, iSize)
        Next
        Exit Sub
' The handler has no Resume, so an error ends only this level: its remaining files and subfolders
' are skipped while the caller's loop carries on.
ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListSize()", CStr(Err.Number) + vbTab + Err.Description + vbTab + _currentWeb.Url)
    End Sub

End Class
