' Gathers list-level facts for the audit reports: whether a list is a library, its internal name,
' counts of lists, columns, users and files, and whether the current account holds the rights a
' chosen report needs. Most methods read SharePoint objects and log any error through the shared
' error log writer, and several then resume at the next statement. GetListCount keeps its running
' total in _listCount and recurses through sub webs when _scopeMode is 1. CheckListPermissions
' reads _reportLabel, _scopeMode, _list and _listTemplateNames, writes a row to a permission-error
' table over _connection, and closes the web it was given.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.Office.Application.Logging
Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Running total shared by every GetListCount call, including its recursive calls into sub
    ''' webs; those methods only add to it, so whatever value it holds beforehand is carried into
    ''' the result.
    ''' </summary>
    Private _listCount As Double

#Region "Check whether the list is a library"
    ''' <summary>
    ''' Checks whether the List is a Document or Picture Library
    ''' </summary>
    ''' <param name="List">List</param>
    ''' <returns>True if the list is a library</returns>
    Private Function IsLibrary2(ByVal List As SPList) As Boolean
        ' On error the handler logs against the web in _web and resumes at the next statement, so
        ' a failing test is skipped rather than ending the check.
        On Error GoTo PermissionHandler
        Dim blnLibrary As Boolean

        ' Catalog galleries (list templates, web parts, site templates) are ruled out before
        ' anything else, so they never count as libraries.
        If List.BaseTemplate = SPListTemplateType.ListTemplateCatalog Or List.BaseTemplate = SPListTemplateType.WebPartCatalog Or List.BaseTemplate = SPListTemplateType.WebTemplateCatalog Then
            blnLibrary = False
        ElseIf List.BaseTemplate = SPListTemplateType.HomePageLibrary Then
            blnLibrary = False
        ElseIf (List.BaseTemplate = SPListTemplateType.DocumentLibrary Or List.BaseTemplate = SPListTemplateType.XMLForm) Or InStr(List.GetType().ToString(), "SPDocumentLibrary") Or List.BaseTemplate = SPListTemplateType.PictureLibrary Or InStr(List.GetType().ToString(), "SPPictureLibrary") Then
            blnLibrary = True
        Else
            blnLibrary = False
        End If

        IsLibrary2 = blnLibrary
        Exit Function
PermissionHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "IsLibrary()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Resume Next
    End Function
#End Region

#Region "Get the List from its root folder name"
    ''' <summary>
    ''' Gets the List whose root folder has the given name
    ''' </summary>
    ''' <param name="ParentWeb">Web</param>
    ''' <param name="FolderName">Root folder name of the List</param>
    ''' <returns>The List, or Nothing if not found</returns>
    Public Function GetListByFolderName(ByVal ParentWeb As SPWeb, ByVal FolderName As String) As SPList
        ' Any error ends the search: it is logged against ParentWeb and the function returns
        ' Nothing, the same result as no match.
        On Error GoTo PermissionHandler
        Dim List As SPList
        Dim ListCollection As SPListCollection = ParentWeb.Lists
        ' Asks the collection to load each list's root folder, which the loop below reads for
        ' every list.
        ListCollection.IncludeRootFolder = True

        For Each List In ListCollection
            ' Case-insensitive match on the root folder name; the first matching list is returned
            ' and any later matches are ignored.
            If String.Compare(List.RootFolder.Name, FolderName, True) = 0 Then
                ListCollection = Nothing
                Return List
            End If
        Next

        ListCollection = Nothing
        Return Nothing
PermissionHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListFromInternalName()", Err.Number & vbTab & Err.Description & vbTab & ParentWeb.Url)
        Return Nothing
    End Function
#End Region

#Region "Get the internal name of the list"
    ''' <summary>
    ''' Gets the internal name of the List from its default view URL
    ''' </summary>
    ''' <param name="List">List</param>
    ''' <returns>Internal name of the List</returns>
    Private Function GetListInternalName2(ByVal List As SPList) As String
        ' Starts empty so that a list with no default view URL yields an empty name.
        Dim strName As String = ""
        On Error GoTo PermissionHandler

        If List.DefaultViewUrl <> "" Then
            strName = List.DefaultViewUrl
            ' Drops the view page. For example, "/sites/a/Shared Documents/Forms/AllItems.aspx"
            ' becomes "/sites/a/Shared Documents/Forms", and "/sites/a/Lists/Tasks/AllItems.aspx"
            ' becomes "/sites/a/Lists/Tasks".
            strName = Mid(strName, 1, InStrRev(strName, "/") - 1)
            ' Library views sit under a Forms folder, so one more segment is removed. This gives
            ' "/sites/a/Shared Documents", while the Lists/Tasks path is left as it is.
            If (strName & "/").EndsWith("/Forms/") Then
                strName = Mid(strName, 1, InStrRev(strName, "/") - 1)
            End If
            ' Keeps the text after the last slash, giving "Shared Documents" or "Tasks" in the
            ' examples above.
            strName = Mid(strName, InStrRev(strName, "/") + 1)
        End If

        Return strName
PermissionHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListInternalName()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Return ""
    End Function
#End Region

#Region "Check Permissions of list"
    ''' <summary>
    ''' Checks the Permission of List
    ''' </summary>
    ''' <param name="ParentWeb">Web</param>
    ''' <remarks>This function checks whether the user has sufficient permission at the List level for the selected report</remarks>
    Public Sub CheckListPermissions(ByVal ParentWeb As SPWeb)
        On Error GoTo PermissionHandler
        Dim objDS As System.Data.DataTable
        Dim ErrDadapter As SqlDataAdapter
        Dim objDR As System.Data.DataRow
        Dim objCB As SqlCommandBuilder
        Dim URl As String = ""

        ErrDadapter = New SqlDataAdapter

        Dim temp As String = ""

        ' Each group of report labels names the rights its report needs. A label not listed here
        ' leaves temp empty, so nothing is recorded for it.
        Select Case _reportLabel
            Case "List Summary", "File Types", "Last Modified Items", "Version History"
                ' If any single right in the group is missing, temp receives the full list of
                ' rights for the whole group, not only the missing one. Later checks in the same
                ' group can only write the same text again.
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.BrowseUserInfo) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                End If

            ' Same pattern without Browse User Information.
            Case "List General Settings", "Added Items", "Modified Items", "Deleted Items", "Newly Added Items", "List Item Summary", "Last Deleted Items", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                End If

            ' Usage reports also need View Usage Data.
            Case "List Hits", "List Visits"
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewUsageData) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                End If

            ' Column and view reports need only View Items.
            Case "List Columns", "List Views"
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) = False Then
                    temp = " - View Items"
                End If

            ' Permission, security and audit reports add Enumerate Permissions to the site-report
            ' rights.
            Case "List Permissions", "List Item Security", "Checked Out Documents (Library only)", "List Folders Security", "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Audit Item Actions", "Audit Custom Events"
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.BrowseUserInfo) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                End If
                If ParentWeb.DoesUserHavePermissions(SPBasePermissions.EnumeratePermissions) = False Then
                    temp = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                End If
        End Select

        ' Only a report with a missing right reaches the database and log steps. When every check
        ' passes, the method goes straight to releasing objects and closing the web.
        If temp <> "" Then

            ' Raises the shared flag that a permission error was found.
            Pelvera.PELMEDOR.Common.GUserPermissionError = True

            'Inserting into DbTable
            objDS = Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM UserPermErrorTable" & Pelvera.PELMEDOR.Common.TaskTableName, _connection, "", False)
            ' The table name is built from a fixed prefix plus the task table name. The command
            ' builder derives the INSERT command from this SELECT, and Update uses that command to
            ' write the new row.
            ErrDadapter = New SqlDataAdapter("SELECT * FROM UserPermErrorTable" & Pelvera.PELMEDOR.Common.TaskTableName, _connection)
            objCB = New System.Data.SqlClient.SqlCommandBuilder(ErrDadapter)
            ErrDadapter.InsertCommand = objCB.GetInsertCommand()
            ErrDadapter.Fill(objDS)

            If Not objDS Is Nothing Then
                objDR = objDS.NewRow
                objDR("Web Application") = ParentWeb.Url
                ' When _scopeMode is 3 the row identifies the single list in _list by its title.
                ' Otherwise it records the template name in _listTemplateNames.
                If _scopeMode = 3 Then
                    URl = _list.Title
                    objDR("Web URL") = _list.Title
                Else
                    URl = _listTemplateNames
                    objDR("Web URL") = _listTemplateNames
                End If
                objDR("Resolution") = "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at Site level and List level:" + vbCrLf + temp
                objDS.Rows.Add(objDR)
                If Not objDR Is Nothing Then objDR = Nothing
                ErrDadapter.Update(objDS)
            End If

            ' When _daysRangeLocked is set, the same message also goes to the error log, using the
            ' web URL if no list title or template name was recorded.
            If _daysRangeLocked = True Then
                If (URl = "") Then
                    URl = ParentWeb.Url
                End If
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CheckListPermission()", "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at Site level and List level:" + vbCrLf + temp + "(URL-" & URl & ")")
            End If

        End If


        If Not objDS Is Nothing Then objDS = Nothing
        If Not ErrDadapter Is Nothing Then ErrDadapter = Nothing

        ' The web passed in is closed and disposed here, so the caller must not use it after this
        ' call.
        If Not ParentWeb Is Nothing Then
            ParentWeb.Close()
            ParentWeb.Dispose()
            ParentWeb = Nothing
        End If
        Exit Sub
PermissionHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CheckListPermission()", Err.Number & vbTab & Err.Description & vbTab & ParentWeb.Url)
        ' Resumes after the failing statement, so a database failure is logged and the remaining
        ' steps still run.
        Resume Next
    End Sub
#End Region

#Region "Populate All list count "
    ''' <summary>
    ''' Counts the Lists of the given template in the web and, when requested, in its sub webs
    ''' </summary>
    ''' <param name="sPWeb">Web</param>
    ''' <param name="ListTemplate">List Template, or "All"</param>
    ''' <returns>Running count of Lists</returns>
    Public Function GetListCount(ByVal sPWeb As SPWeb, ByVal ListTemplate As String) As Double
        On Error GoTo PermissionHandler

        Dim SPList As SPList
        Dim ListCollection As SPListCollection

        Dim LstTemplate As SPListTemplate
        Dim LstTemplateCol As SPListTemplateCollection
        Dim strList As String
        Dim SubWeb As SPWeb

        ' "All" counts every list except the three catalog galleries. This branch does not check
        ' for cancellation.
        If ListTemplate = "All" Then
            ListCollection = sPWeb.Lists

            For Each SPList In ListCollection
                If (Not SPList.BaseTemplate = SPListTemplateType.WebTemplateCatalog And Not SPList.BaseTemplate = SPListTemplateType.ListTemplateCatalog And Not SPList.BaseTemplate = SPListTemplateType.WebPartCatalog) Then
                    _listCount = _listCount + 1
                End If
            Next

        Else
            ListCollection = sPWeb.Lists
            ' Resolves the template type by matching template names against the field
            ' _listTemplateNames, not against the ListTemplate parameter, which serves here only
            ' to choose between the two branches.
            LstTemplateCol = sPWeb.ListTemplates

            strList = Nothing
            'To Get the ListTemplate Type from the List Template Gallery
            For Each LstTemplate In LstTemplateCol
                If (LstTemplate.Name = _listTemplateNames) Then
                    ' CStr turns the enum into its numeric text. BaseTemplate is later compared
                    ' with this text.
                    strList = CStr(LstTemplate.Type)
                    Exit For
                End If
            Next

            For Each SPList In ListCollection
                ' When IsCancellationRequested() returns True, the loop stops and the total keeps what was counted
                ' up to that point.
                If IsCancellationRequested() Then Exit For
                If SPList.BaseTemplate = strList Then
                    _listCount = _listCount + 1
                End If
            Next

        End If

        If Not ListCollection Is Nothing Then ListCollection = Nothing

        ' With _scopeMode 1 the count recurses into every sub web, and each sub web is closed and
        ' disposed once its call returns. The recursive return values are ignored because every
        ' call adds into the shared _listCount. For example, starting from 0 with 3 counted lists
        ' at the root and 2 and 4 in two sub webs, the total goes 3, 5, 9.
        If _scopeMode = 1 Then
            For Each SubWeb In sPWeb.Webs
                GetListCount(SubWeb, ListTemplate)
                If Not SubWeb Is Nothing Then
                    SubWeb.Close()
                    SubWeb.Dispose()
                    SubWeb = Nothing
                End If
            Next
        End If
        GetListCount = _listCount

        Exit Function
PermissionHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetAllListCount()", Err.Number & vbTab & Err.Description & vbTab & sPWeb.Url)
        ' Errors are logged against sPWeb and execution resumes at the next statement, so the
        ' lists counted before the error stay in the total.
        Resume Next
    End Function
#End Region

#Region "Get the Field Collection for the List/Library"

    ''' <summary>
    ''' Returns how many of the list's fields pass CommonFunctions2.IsProperField2. With On Error
    ''' Resume Next, a failing step is skipped and the count reached so far is returned.
    ''' </summary>
    Private Function GetColCount(ByVal SPList As SPList) As Integer
        On Error Resume Next

        Dim SPField As SPField
        Dim FldCol As SPFieldCollection
        Dim iCount As Integer = 0

        iCount = SPList.Fields.Count

        ' A list reporting zero fields returns 0 without walking the collection. Otherwise the
        ' count restarts at 0 and only fields that pass the check are counted.
        If iCount <> 0 Then
            iCount = 0
            FldCol = SPList.Fields

            For Each SPField In FldCol
                'To restrict the static columns of Document Libraries from displaying in the Report
                If CommonFunctions2.IsProperField2(SPField) = True Then
                    iCount = iCount + 1
                End If
            Next
            FldCol = Nothing

        End If
        Return iCount
    End Function

#End Region

#Region "Count for  the Users Associated with the List"

    ''' <summary>
    ''' Counts pairs of a user of _web and a role assignment on the list whose member ID equals that
    ''' user's ID. The users come from _web, not from the list's own web, and the work grows with
    ''' users times assignments. Any error is logged and the result is 0.
    ''' </summary>
    Private Function CountUserPermissions(ByVal SPList As SPList) As Long
        On Error GoTo PermissionHandler

        Dim rAssignment As SPRoleAssignment
        Dim SPWebUser As SPUser
        Dim iCount As Long = 0

        For Each SPWebUser In _web.Users
            For Each rAssignment In SPList.RoleAssignments
                If (SPWebUser.ID = rAssignment.Member.ID) Then
                    iCount = iCount + 1
                End If
            Next
        Next
        Return iCount
PermissionHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetUserCount()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        Return 0
    End Function

#End Region

#Region "Count of the lists of a template"
    ''' <summary>
    ''' The count is returned as a string. The loop also stops early when IsCancellationRequested() returns True.
    ''' </summary>
    Public Function CountListsOfTemplate(ByVal ListColCollection As SPListCollection, ByVal ListTemplate As String) As String
        ' Nothing here traps errors, so an exception while reading the collection reaches the
        ' caller.
        Dim ListCountstr As String
        Dim TotalListCount As Long = 0
        Dim SPList As SPList

        For Each SPList In ListColCollection
            If IsCancellationRequested() Then
                Exit For
            End If
            ' BaseTemplate is compared with the string through implicit conversion, so
            ' ListTemplate has to be text that the conversion can match, such as the numeric text
            ' CStr gives for a template type in GetListCount. For example, four matching lists
            ' return "4".
            If SPList.BaseTemplate = ListTemplate Then
                TotalListCount = TotalListCount + 1
            End If
        Next

        ListCountstr = CStr(TotalListCount)

        Return ListCountstr
    End Function
#End Region

#Region "Count of the files in a folder"
    ''' <summary>
    ''' Counts the files in the folder and in its sub folders, except the Forms folder
    ''' </summary>
    ''' <param name="Folder">Folder</param>
    ''' <returns>Number of files</returns>
    Public Function CountFilesInFolder(ByVal Folder As SPFolder) As Object
        ' Starts at 0 in each call. The Long total is returned boxed as Object and converted back
        ' with CLng by the recursive call.
        Dim FileCount As Long
        Dim SubFolder As SPFolder

        FileCount = FileCount + Folder.Files.Count

        ' Recurses into every sub folder except ones named Forms in any letter case, at every
        ' depth. For example, a folder with 3 files, a Forms sub folder with 2, and an Archive sub
        ' folder with 5 files plus an Old folder with 1 gives 3 + 5 + 1 = 9. There is no error
        ' handler, so failures reach the caller.
        For Each SubFolder In Folder.SubFolders
            If SubFolder.Name.ToUpper() <> "FORMS" Then
                FileCount = FileCount + CLng(CountFilesInFolder(SubFolder))
            End If
        Next

        CountFilesInFolder = FileCount
    End Function
#End Region

End Class
