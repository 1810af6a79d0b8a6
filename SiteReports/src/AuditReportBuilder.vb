' Builds permission-audit rows for SharePoint lists or for the items of one list, and writes them
' to a database one row at a time through the shared _reportTable and _reportAdapter. RunInventory
' chooses the path from _scopeMode: 3 sends _list in _web to WriteListItemInventory, and any other
' value hands the web's list collection to EnumerateLists2. Both write methods first read every
' role assignment into a member-to-permission-levels map, then emit one row for each pair of
' permission level and member that holds it. The table and adapter must already be bound to
' columns that match the names each method sets. Failures are logged through ErrorLog and the
' loops carry on with the next row or item.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter
    ''' <summary>
    ''' Chooses the inventory path in RunInventory: 3 means item level for _list, and anything else
    ''' means list level for _web.
    ''' </summary>
    Dim _scopeMode As Integer
    ''' <summary>
    ''' Site being reported on; its Url also appears in log messages, including those from
    ''' GetListTemplateName.
    ''' </summary>
    Private _web As SPWeb
    ''' <summary>
    ''' List whose items are inventoried; read only when _scopeMode is 3.
    ''' </summary>
    Dim _list As SPList
    ''' <summary>
    ''' Row buffer for the adapter. The list path and the item path set different column names, so
    ''' its schema has to match the mode being run.
    ''' </summary>
    Dim _reportTable As DataTable
    ''' <summary>
    ''' Sends each buffered row to the database; Update is called once per row by both write
    ''' methods.
    ''' </summary>
    Dim _reportAdapter As SqlDataAdapter
#Region "Inventory"
    ''' <summary>
    ''' Maps a list base-template number to a readable label; for example, 101 gives
    ''' "DocumentLibrary". A number with no Case keeps the initial empty string, so the caller gets
    ''' an empty label and no error.
    ''' </summary>
    Private Function GetListTemplateName(ByVal iListBaseType As Integer) As String
        Dim GetListTemplateNameRet As String
        Dim sTemplateType As String = ""
        Try
            Select Case iListBaseType
                Case -1
                    sTemplateType = "InvalidType"
                Case 0
                    sTemplateType = "NoListTemplate"
                Case 100
                    sTemplateType = "GenericList"
                Case 101
                    sTemplateType = "DocumentLibrary"
                Case 102
                    sTemplateType = "Survey"
                Case 103
                    sTemplateType = "Links"
                Case 104
                    sTemplateType = "Announcements"
                Case 105
                    sTemplateType = "Contacts"
                Case 106
                    sTemplateType = "Events"
                Case 107
                    sTemplateType = "Tasks"
                Case 108
                    sTemplateType = "DiscussionBoard"
                Case 109
                    sTemplateType = "PictureLibrary"
                Case 110
                    sTemplateType = "DataSources"
                Case 111
                    sTemplateType = "WebTemplateCatalog"
                Case 112
                    sTemplateType = "UserInformation"
                Case 113
                    sTemplateType = "WebPartCatalog"
                Case 114
                    sTemplateType = "ListTemplateCatalog"
                Case 115
                    sTemplateType = "XMLForm"
                Case 116
                    sTemplateType = "MasterPageCatalog"
                Case 117
                    sTemplateType = "NoCodeWorkflows"
                Case 118
                    sTemplateType = "WorkflowProcess"
                Case 119
                    sTemplateType = "WebPageLibrary"
                Case 120
                    sTemplateType = "CustomGrid"
                Case 121
                    sTemplateType = "SolutionCatalog"
                Case 122
                    sTemplateType = "NoCodePublic"
                Case 123
                    sTemplateType = "ThemeCatalog"
                Case 124
                    sTemplateType = "DesignCatalog"
                Case 125
                    sTemplateType = "AppDataCatalog"
                Case 130
                    sTemplateType = "DataConnectionLibrary"
                Case 140
                    sTemplateType = "WorkflowHistory"
                Case 150
                    sTemplateType = "GanttTasks"
                Case 151
                    sTemplateType = "Product Help"
                Case 160
                    sTemplateType = "AccessRequest"
                Case 171
                    sTemplateType = "TasksWithTimelineAndHierarchy"
                Case 175
                    sTemplateType = "MaintenanceLogs"
                Case 200
                    sTemplateType = "Meetings"
                Case 201
                    sTemplateType = "Agenda"
                Case 202
                    sTemplateType = "MeetingUser"
                Case 204
                    sTemplateType = "Decision"
                Case 207
                    sTemplateType = "MeetingObjective"
                Case 210
                    sTemplateType = "TextBox"
                Case 211
                    sTemplateType = "ThingsToBring"
                Case 212
                    sTemplateType = "HomePageLibrary"
                Case 300
                    sTemplateType = "Sites"
                Case 301
                    sTemplateType = "Posts"
                Case 302
                    sTemplateType = "Comments"
                Case 303
                    sTemplateType = "Categories"
                Case 398
                    sTemplateType = "Access Services Application Log"
                Case 399
                    sTemplateType = "Access Services System Objects"
                Case 402
                    sTemplateType = "Facility"
                Case 403
                    sTemplateType = "Whereabouts"
                Case 404
                    sTemplateType = "CallTrack"
                Case 405
                    sTemplateType = "Circulation"
                Case 420
                    sTemplateType = "Timecard"
                Case 421
                    sTemplateType = "Holidays"
                Case 432
                    sTemplateType = "Sample KPIs"
                Case 433
                    sTemplateType = "Reports Library"
                Case 434
                    sTemplateType = "Reference Library"
                Case 480
                    sTemplateType = "Dashboard"
                Case 499
                    sTemplateType = "IMEDic"
                Case 600
                    sTemplateType = "ExternalList"
                Case 700
                    sTemplateType = "MySiteDocumentLibrary"
                Case 850
                    sTemplateType = "Pages"
                Case 851
                    sTemplateType = "Asset Libary"
                Case 1100
                    sTemplateType = "IssueTracking"
                Case 1200
                    sTemplateType = "AdminTasks"
                Case 1220
                    sTemplateType = "HealthRules"
                Case 1221
                    sTemplateType = "HealthReports"
                Case 1300
                    sTemplateType = "Translation Management Library"
                Case 1301
                    sTemplateType = "Languages & Translations"
                Case 2100
                    sTemplateType = "PowerPoint Slide Library"
                Case 10102
                    sTemplateType = "Converted Forms"
            End Select
        Catch ex As Exception
            ' Logs with the class-level _web URL rather than a list URL, since no list is passed
            ' in.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getListTemplateName()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        End Try
        GetListTemplateNameRet = sTemplateType
        Return GetListTemplateNameRet
    End Function

    ''' <summary>
    ''' Summarises the file types of the items as "type: count; " pairs in the order first seen,
    ''' followed by "Others: n" for items that were not counted under any type. For example, items
    ''' typed docx, docx and pdf plus one untyped folder give "docx: 2; pdf: 1; Others: 1".
    ''' sFieldName is used only in log messages.
    ''' </summary>
    Private Function GetListItemFileTypes(ByVal slistItemColls As SPListItemCollection, ByVal sFieldName As String) As String
        Dim GetListItemFileTypesRet As String
        Dim sFileTypes As String = ""
        Try
            Dim _totalListItemCount As Integer = 0
            Dim aListFileType As New List(Of String)
            ' First pass collects the distinct non-empty File_x0020_Type values. An item with a
            ' missing or empty value adds no type and later falls into Others.
            For Each _listItem As SPListItem In slistItemColls
                If _listItem("File_x0020_Type") IsNot Nothing Then
                    If _listItem("File_x0020_Type").ToString() <> "" Then
                        If Not aListFileType.Contains(_listItem("File_x0020_Type").ToString()) Then
                            aListFileType.Add(_listItem("File_x0020_Type").ToString())
                        End If
                    End If
                End If
            Next
            ' When no item has a type, counting is skipped and the whole item count becomes
            ' Others; for example, 5 untyped items give "Others: 5".
            If Not aListFileType.Count = 0 Then
                ' Second pass rescans the whole collection once per distinct type, so the work
                ' grows with items times types.
                For Each sFieldItem As String In aListFileType
                    Try
                        If Not sFieldItem Is Nothing Then
                            Dim filetypeItemCount As Integer = 0
                            If Not (slistItemColls Is Nothing) Then
                                For Each _listItem As SPListItem In slistItemColls
                                    If _listItem("File_x0020_Type") IsNot Nothing AndAlso _listItem("File_x0020_Type").ToString() = sFieldItem Then
                                        filetypeItemCount += 1
                                    End If
                                Next
                            End If
                            ' Each pair keeps its trailing "; ", and Others is appended directly
                            ' after the last pair.
                            sFileTypes = sFileTypes + sFieldItem + ": " + filetypeItemCount.ToString() + "; "
                            _totalListItemCount += filetypeItemCount
                            filetypeItemCount = 0
                        End If
                    Catch ex As Exception
                        ' A failure while counting one type skips that type's entry and its
                        ' addition to the total, so its items are reported under Others instead.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getListItemFileTypes()", "Enumerate Types", ex.Message + vbTab + sFieldName)
                    End Try
                Next
            End If
            ' An empty collection adds no Others part, and Others appears only when some items
            ' were left uncounted.
            If slistItemColls.Count <> 0 Then
                If slistItemColls.Count - _totalListItemCount <> 0 Then
                    sFileTypes = (sFileTypes + "Others: " + (slistItemColls.Count - _totalListItemCount).ToString())
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getListItemFileTypes()", ex.Message + vbTab + sFieldName)
        End Try
        GetListItemFileTypesRet = sFileTypes
        Return GetListItemFileTypesRet
    End Function

    ''' <summary>
    ''' Writes one database row for each pair of permission level and member on a list, repeating
    ''' the list's metadata, column count and file-type summary on every row.
    ''' </summary>
    Private Sub WriteListInventoryInfo(ByVal oWeb As SPWeb, ByVal oList As SPList)

        Dim begintime As DateTime = Now

        Dim sListItemUrl As String = ""
        Dim sListUrl As String = ""
        Dim sListformedUrl As String = ""

        Try
            ' Cancellation is checked here and again inside each loop; returning stops further
            ' rows, but rows already written stay in the database.
            If IsCancelled() Then Return
            Dim iColumnCount As Int16 = 0
            'Getting columns count
            Dim xmlList As XElement = XElement.Parse(oList.SchemaXml)

            ' First column count: fields from the schema's Fields elements are filtered by
            ' IsNonSharePointSource, then by IsVisibleField, each stage followed by its selector.
            Dim _listVisibleCustomFields As IEnumerable(Of XElement) = xmlList.Elements("Fields").Elements().Where(New Func(Of XElement, Boolean)(AddressOf IsNonSharePointSource)).Select(New Func(Of XElement, XElement)(AddressOf SelectFieldElement))

            Dim _listVisibleCustomFieldCollection As IEnumerable(Of XElement) = _listVisibleCustomFields.ToList().Where(New Func(Of XElement, Boolean)(AddressOf IsVisibleField)).Select(New Func(Of XElement, XElement)(AddressOf SelectHiddenFieldElement))

            ' Second column count starts from the children of the first Fields element and passes
            ' through four successive filter-and-select stages. The list's column count is the sum
            ' of both pipelines' final counts.
            Dim _listHiddenFields As IEnumerable(Of XElement) = xmlList.Element("Fields").Elements().Where(New Func(Of XElement, Boolean)(AddressOf IsEditableField)).Select(New Func(Of XElement, XElement)(AddressOf SelectEditableElement))

            Dim _listHiddenFieldRefs As IEnumerable(Of XElement) = _listHiddenFields.ToList().Where(New Func(Of XElement, Boolean)(AddressOf IsNonIdFieldRef)).Select(New Func(Of XElement, XElement)(AddressOf SelectFieldRefElement))

            Dim _listHiddenFieldGroups As IEnumerable(Of XElement) = _listHiddenFieldRefs.ToList().Where(New Func(Of XElement, Boolean)(AddressOf IsOutsideHiddenGroup)).Select(New Func(Of XElement, XElement)(AddressOf SelectGroupElement))

            Dim _listHiddenFieldCollection As IEnumerable(Of XElement) = _listHiddenFieldGroups.ToList().Where(New Func(Of XElement, Boolean)(AddressOf IsElementVisible)).Select(New Func(Of XElement, XElement)(AddressOf ReturnElement))

            iColumnCount += _listVisibleCustomFieldCollection.Count()
            iColumnCount += _listHiddenFieldCollection.Count()

            sListformedUrl = oWeb.Url
            sListUrl = oList.DefaultViewUrl
            ' BaseTemplate is an enumeration, so it is converted to Integer for the label lookup.
            Dim sBaseTemplateName As String = GetListTemplateName(CInt(oList.BaseTemplate))
            ' Computed once per list from all of its items; the list URL is passed only for
            ' logging.
            Dim sFileTypes As String = GetListItemFileTypes(oList.Items, sListUrl)

            ' Keyed by member name. A second assignment with the same name makes Add throw, and
            ' the outer catch then ends this list.
            Dim _listPermissionLevelsGroupsOrUsers As New Dictionary(Of String, List(Of String))
            Dim _listPermissionLevels As New List(Of String)
            Dim _listGroupsOrUsers As New List(Of String)
            Dim sPermissionLevel As String = String.Empty
            Dim sGroupsOrUsers As String = String.Empty

            ' First pass records each permission level once, in first-seen order, and the full set
            ' of levels for each member.
            For Each spRoleAssignment As SPRoleAssignment In oList.RoleAssignments
                If IsCancelled() Then Return
                Dim _roleDefinitionsPerMember As New List(Of String)
                For Each spRoleDefinitionBinding As SPRoleDefinition In spRoleAssignment.RoleDefinitionBindings
                    If Not _listPermissionLevels.Contains(spRoleDefinitionBinding.Name) Then
                        _listPermissionLevels.Add(spRoleDefinitionBinding.Name)
                    End If
                    _roleDefinitionsPerMember.Add(spRoleDefinitionBinding.Name)
                Next
                _listPermissionLevelsGroupsOrUsers.Add(spRoleAssignment.Member.Name, _roleDefinitionsPerMember)
            Next

            ' For each level, gathers the members holding it and writes their rows. Members A
            ' (Read, Contribute) and B (Read) give rows (Read, A), (Read, B) and then (Contribute,
            ' A).
            For Each _sPermissionLevel As String In _listPermissionLevels
                Try
                    If IsCancelled() Then Return
                    For Each _pair As KeyValuePair(Of String, List(Of String)) In _listPermissionLevelsGroupsOrUsers
                        If _pair.Value.Contains(_sPermissionLevel) Then
                            _listGroupsOrUsers.Add(_pair.Key)
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()", ex.Message, sListformedUrl)
                End Try

                Dim iGroupCount As Integer = 0
                ' Declared inside the level loop, so the status message is sent once for each
                ' level that writes at least one row.
                Dim bRowInserted As Boolean = False
                For Each sGroupOrUser As String In _listGroupsOrUsers
                    Try
                        If IsCancelled() Then Return
                        Dim oDataRow As DataRow = Nothing
                        oDataRow = _reportTable.NewRow()
                        oDataRow("List Title") = oList.Title
                        ' The URL is the web URL joined directly to DefaultViewUrl, with no
                        ' separator added.
                        oDataRow("List URL") = oWeb.Url + oList.DefaultViewUrl
                        oDataRow("Created Date") = oList.Created
                        oDataRow("Modified Date") = oList.LastItemModifiedDate
                        oDataRow("Description") = oList.Description
                        oDataRow("List Template") = sBaseTemplateName
                        oDataRow("Base Type") = oList.BaseType
                        oDataRow("Number of List Items") = CType(oList.ItemCount, Integer)
                        ' Records whether the list breaks inheritance, using the same label for
                        ' every row of this list.
                        If oList.HasUniqueRoleAssignments = True Then
                            oDataRow("Permission Type") = "Unique"
                        Else
                            oDataRow("Permission Type") = "Inherited"
                        End If
                        oDataRow("Permission Level") = CType(_sPermissionLevel, String)
                        oDataRow("Groups/Users") = sGroupOrUser
                        If sFileTypes IsNot Nothing Then
                            oDataRow("File Type") = sFileTypes
                        Else
                            oDataRow("File Type") = "  "
                        End If
                        oDataRow("Number of Columns") = iColumnCount

                        ' Add, Update and Clear keep at most one pending row. Clear removes the
                        ' row instead of marking it deleted, so later Updates issue no deletes for
                        ' it.
                        _reportTable.Rows.Add(oDataRow)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()

                        If Not bRowInserted Then
                            ReportGenerator("Retrieving details from '" & oList.DefaultViewUrl & "'", 0)
                            bRowInserted = True
                        End If
                    Catch ex As Exception
                        ' If Update throws, Clear is skipped, so the row stays in _reportTable and
                        ' is sent again with the next row's Update.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()- Adding to Database", ex.Message, sListUrl)
                    End Try
                Next ' For Each sGroupOrUser As String In _listGroupsOrUsers

                ' Emptied so that the next permission level starts with no members carried over.
                _listGroupsOrUsers.Clear()
            Next

            _listPermissionLevelsGroupsOrUsers.Clear()
            _listPermissionLevels.Clear()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListInventoryInfoIntoDB()", ex.Message, sListformedUrl)
        End Try

    End Sub

    ''' <summary>
    ''' On Error Resume Next lets a runtime error in either branch continue with the next statement
    ''' instead of leaving the method.
    ''' </summary>
    Private Sub RunInventory()
        On Error Resume Next
        If _scopeMode = 3 Then
            If IsCancelled() Then Return
            WriteListItemInventory(_web, _list)
        Else
            ' The list-level path posts one status message for the web, then passes its full list
            ' collection and two Nothing arguments to EnumerateLists2.
            ReportGenerator("Working on '" & _web.Title & "'", 0)
            Dim oListColls As SPListCollection = _web.Lists
            EnumerateLists2(_web, oListColls, Nothing, Nothing)
            oListColls = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes one row for each pair of permission level and member on every item of a list. File
    ''' fields are filled only when IsLibrary2 reports the list as a library.
    ''' </summary>
    Private Sub WriteListItemInventory(ByVal oWeb As SPWeb, ByVal oList As SPList)
        Dim sListUrl As String = oWeb.Url
        Dim sListItemUrl As String = ""
        Dim slistItemColls As SPListItemCollection = oList.Items
        Try
            If IsCancelled() Then Return
            ' A list with no items writes nothing and posts no status message.
            If slistItemColls.Count <> 0 Then
                For Each oListItem As SPListItem In slistItemColls
                    Try
                        If IsCancelled() Then Return
                        Dim sItemName As String = ""
                        Dim sFileSize As String = ""
                        Dim sFileType As String = ""
                        Dim sWhereUsed As String = ""
                        Dim formattedFileSize As String = ""
                        Dim FileVersion As String = ""
                        If IsLibrary2(oList) Then
                            sListItemUrl = oListItem.File.Url
                            sItemName = oListItem.Name
                            If oListItem.File.Exists Then
                                ' Size in megabytes from TotalLength divided by 1048576 and
                                ' formatted to three decimals, then passed through CDbl and CStr,
                                ' which drops trailing zeros. For example, 1572864 bytes gives
                                ' "1.500" and then "1.5". A file that does not exist leaves the
                                ' size empty.
                                sFileSize = CStr(CDbl(Format(oListItem.File.TotalLength / 1048576, "#.000")))
                            End If
                            If oListItem("File_x0020_Type") IsNot Nothing AndAlso oListItem("File_x0020_Type").ToString() <> "" Then
                                sFileType = oListItem("File_x0020_Type").ToString()
                            End If
                        Else
                            ' For a non-library list the item URL is only the list title and the
                            ' item title joined by "/".
                            sListItemUrl = oList.Title & "/" & oListItem.Title
                            ' File items take their Title and folders their Name; any other object
                            ' type leaves the name empty.
                            If oListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                sItemName = oListItem.Title
                            ElseIf oListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                sItemName = oListItem.Name
                            End If
                        End If

                        Dim _listItemPermissionLevelsGroupsOrUsers As New Dictionary(Of String, List(Of String))
                        Dim _listItemPermissionLevels As New List(Of String)
                        Dim _listItemGroupsOrUsers As New List(Of String)
                        Dim sPermissionLevel As String = String.Empty
                        Dim sGroupsOrUsers As String = String.Empty

                        ' Same level and member gathering as in WriteListInventoryInfo. A
                        ' duplicate member name throws into the per-item catch, which skips that
                        ' item's remaining rows.
                        For Each spRoleAssignment As SPRoleAssignment In oListItem.RoleAssignments
                            Dim _roleDefinitionsPerMember As New List(Of String)
                            If IsCancelled() Then Return
                            For Each spRoleDefinitionBinding As SPRoleDefinition In spRoleAssignment.RoleDefinitionBindings
                                If Not _listItemPermissionLevels.Contains(spRoleDefinitionBinding.Name) Then
                                    _listItemPermissionLevels.Add(spRoleDefinitionBinding.Name)
                                End If
                                _roleDefinitionsPerMember.Add(spRoleDefinitionBinding.Name)
                            Next
                            _listItemPermissionLevelsGroupsOrUsers.Add(spRoleAssignment.Member.Name, _roleDefinitionsPerMember)
                        Next

                        ' Declared outside the level loop, so the status message is sent at most
                        ' once per item.
                        Dim bItemRowInserted As Boolean = False
                        For Each _permissionLevel As String In _listItemPermissionLevels
                            For Each _pair As KeyValuePair(Of String, List(Of String)) In _listItemPermissionLevelsGroupsOrUsers
                                If _pair.Value.Contains(_permissionLevel) Then
                                    _listItemGroupsOrUsers.Add(_pair.Key)
                                End If
                            Next

                            For Each sGroupOrUser As String In _listItemGroupsOrUsers
                                If IsCancelled() Then Return
                                Try
                                    Dim oItemDataRow As DataRow = Nothing
                                    oItemDataRow = _reportTable.NewRow()
                                    oItemDataRow("List Name") = oList.Title
                                    oItemDataRow("List Item URL") = sListItemUrl
                                    oItemDataRow("List Item ID") = CType(oListItem("ID").ToString, String)
                                    oItemDataRow("List Item Title") = sItemName
                                    ' Keeps the text after the first "#" of the lookup value; for
                                    ' example, "12;#name" gives "name". With no "#", InStr returns
                                    ' 0 and Mid returns the whole string.
                                    oItemDataRow("Author") = CType(Mid(oListItem("Author").ToString(), InStr(oListItem("Author").ToString(), "#") + 1), String)

                                    oItemDataRow("Created Date") = oListItem("Created")
                                    oItemDataRow("Editor") = CType(Mid(oListItem("Editor").ToString(), InStr(oListItem("Editor").ToString(), "#") + 1), String)
                                    oItemDataRow("Modified Date") = oListItem("Modified")
                                    If oListItem.HasUniqueRoleAssignments = True Then
                                        oItemDataRow("Permission Type") = "Unique"
                                    Else
                                        oItemDataRow("Permission Type") = "Inherited"
                                    End If
                                    oItemDataRow("Permission Level") = CType(_permissionLevel, String)
                                    oItemDataRow("Groups/Users") = sGroupOrUser
                                    oItemDataRow("File Directory") = CType(oListItem("FileDirRef").ToString(), String)
                                    oItemDataRow("File Type") = sFileType
                                    oItemDataRow("Version") = CType(oListItem("_UIVersionString").ToString(), String)
                                    ' Only library rows get a size; for other lists the column is
                                    ' left at its default value.
                                    If IsLibrary2(oList) Then
                                        oItemDataRow("File Size (in MB)") = sFileSize
                                    End If
                                    ' Same add, update and clear cycle as the list path, keeping
                                    ' the table to one pending row.
                                    _reportTable.Rows.Add(oItemDataRow)
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()

                                    If Not bItemRowInserted Then
                                        ReportGenerator("Retrieving details for '" & oList.DefaultViewUrl & "'", 0)
                                        bItemRowInserted = True
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemInventoryInfoIntoDB()-Adding to Database", ex.Message & vbTab & sListItemUrl)
                                End Try
                            Next

                            ' Cleared so the next level gathers its own members.
                            _listItemGroupsOrUsers.Clear()
                        Next

                        _listItemPermissionLevelsGroupsOrUsers.Clear()
                        _listItemPermissionLevels.Clear()
                    Catch ex As Exception
                        ' A failure on one item is logged and the loop moves on to the next item.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemInventoryInfoIntoDB()", " List Item", ex.Message & vbTab & sListUrl)
                    End Try
                Next
                ' Reset after all items are processed; sListUrl, the web URL, is what the outer
                ' catch logs.
                sListItemUrl = ""
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemInventoryInfoIntoDB()", ex.Message & vbTab & sListUrl)
        End Try
    End Sub
#End Region


End Class
