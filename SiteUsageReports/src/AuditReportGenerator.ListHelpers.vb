' Helpers for SharePoint list reports. They build a table that pairs list-level audit entries with
' document audit entries logged at the same local time, decide whether a list is a library, find a
' list by its root folder name, and derive a list's URL segment. They also count proper fields,
' directly assigned users and lists matching a template number. The last one checks the running
' account's rights on a web for the current report label and stores any shortfall in
' UserPermErrorTable. Class fields such as _currentWeb, _reportLabel, _reportScope, _connection
' and _isScheduledTask supply context, and ShouldCancelCollection lets long loops stop early.
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.SharePoint
Imports System.Data.OleDb
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports Pelvera.Office.Application.Logging
Imports System.Xml.XPath
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Web
Imports Pelvera.PELMEDOR

Partial Public Class AuditReportGenerator
Implements IPermissionReporter

    '-----------------------------------------------------------------------------------------------------------
    ' Function          :   BuildAuditTable
    ' Input             :   
    ' Output            :   DataTable
    ' Purpose           :   Get List Deleted Items
    '-----------------------------------------------------------------------------------------------------------
    Private Function BuildAuditTable(ByVal objWeb As SPWeb, ByVal objList As SPList, ByVal objAuditEntriesDelete As SPAuditEntryCollection) As DataTable

        ' Resume Next skips any failing statement and carries on, so the Err checks below are the
        ' only place failures show up, and only as log entries.
        On Error Resume Next
        Dim objUser As SPUserCollection = Nothing
        Dim objSPAuditEntry As SPAuditEntry = Nothing
        Dim dtAddedItems, dt As DataTable

        ' dtAddedItems is a scratch table of Document entries and dt is the result; both get the
        ' same four text columns so matched values can be copied across by column name.
        dt = New DataTable
        dtAddedItems = New DataTable

        dtAddedItems.Columns.Add("Occurred")
        dtAddedItems.Columns.Add("ItemName")
        dtAddedItems.Columns.Add("GUID")
        dtAddedItems.Columns.Add("URL")

        dt.Columns.Add("Occurred")
        dt.Columns.Add("ItemName")
        dt.Columns.Add("GUID")
        dt.Columns.Add("URL")


        For Each objSPAuditEntry In objAuditEntriesDelete
            ' The code prepends "/" to DocLocation before comparing it with the root folder's
            ' server-relative URL. It accepts the exact root or anything under root plus "/", and
            ' that trailing slash keeps a sibling such as "/Lists/Tasks2" from matching the list
            ' "/Lists/Tasks".
            If ("/" & objSPAuditEntry.DocLocation).StartsWith(objList.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals("/" & objSPAuditEntry.DocLocation, objList.RootFolder.ServerRelativeUrl, StringComparison.InvariantCultureIgnoreCase) Then
                ' Cancelling jumps straight to the return, so the caller gets the rows built so
                ' far.
                If ShouldCancelCollection() Then GoTo NoDataFound

                ' Clearing per entry keeps an error left over from the previous entry from being
                ' logged again under this one.
                Err.Clear()

                Dim objUserInfo As SPUser
                Dim dtOccurred As DateTime
                Dim sItemType, sTitle As String
                Dim itemGuid As Guid

                ' The converted time's ToString text is the key that joins List entries to
                ' Document entries, so both branches must use this same value and format.
                dtOccurred = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objSPAuditEntry.Occurred)

                itemGuid = objSPAuditEntry.ItemId

                ' Only List and Document item types are handled; other types add nothing but still
                ' reach the Err check after the Select.
                Select Case objSPAuditEntry.ItemType
                    Case SPAuditItemType.List
                        Dim xDoc As New XmlDocument
                        Dim rowsAdd As DataRow()
                        ' Wrapping EventData in one <xml> root lets bare text or several sibling
                        ' elements parse, and InnerText then joins all their text into one string.
                        xDoc.LoadXml("<xml>" & objSPAuditEntry.EventData & "</xml>")
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                        End If
                        sTitle = xDoc.InnerText
                        If sTitle <> "" Then
                            ' A List entry yields output only if a Document entry with the
                            ' identical local-time string was processed earlier in the collection,
                            ' so entry order matters; a document entry and a list entry logged in
                            ' the same second produce one row, while the reverse order produces
                            ' none.
                            rowsAdd = dtAddedItems.Select("Occurred='" & dtOccurred.ToString & "'")
                            If rowsAdd IsNot Nothing And rowsAdd.Length > 0 Then
                                Dim rTemp As DataRow
                                Dim row As DataRow = Nothing
                                ' One result row is made per List entry; when several document
                                ' rows match, the loop overwrites the fields, so the last match
                                ' supplies URL, Occurred and GUID.
                                row = dt.NewRow
                                For Each rTemp In rowsAdd
                                    row("URL") = rTemp("URL").ToString
                                    row("Occurred") = rTemp("Occurred").ToString
                                    row("GUID") = rTemp("GUID").ToString
                                Next
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                                End If
                                ' ItemName takes the List entry's event text, not the title stored
                                ' on the matched document row.
                                row("ItemName") = sTitle
                                dt.Rows.Add(row)

                                If row IsNot Nothing Then
                                    row = Nothing
                                End If
                            End If
                        End If
                    ' Document entries are never returned directly; they are stored in
                    ' dtAddedItems so that later List entries can match them.
                    Case SPAuditItemType.Document
                        Dim xDoc As New XmlDocument
                        xDoc.LoadXml("<xml>" & objSPAuditEntry.EventData & "</xml>")
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                        End If
                        sTitle = xDoc.InnerText
                        Dim row1 As DataRow = Nothing
                        row1 = dtAddedItems.NewRow
                        row1("Occurred") = dtOccurred.ToString
                        row1("ItemName") = sTitle
                        ' URL keeps DocLocation as stored, without the leading slash added for the
                        ' filter above.
                        row1("URL") = objSPAuditEntry.DocLocation.ToString
                        row1("GUID") = objSPAuditEntry.ItemId
                        dtAddedItems.Rows.Add(row1)
                        If row1 IsNot Nothing Then
                            row1 = Nothing
                        End If
                End Select
                ' Logs any error still set from processing this entry.
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If
            End If
        Next

' Reached after the loop ends or through cancellation, returning whatever dt holds.
NoDataFound:
        Return dt

    End Function
    ''' <summary>
    ''' Catalogs and the home page library are excluded first; then document, XML form and picture
    ''' templates count as libraries, as does any list whose runtime type name contains
    ''' SPDocumentLibrary or SPPictureLibrary.
    ''' </summary>
    Private Function IsLibrary2(ByVal L As SPList) As Boolean
        On Error GoTo ErrorHandling
        If L.BaseTemplate = SPListTemplateType.ListTemplateCatalog Or L.BaseTemplate = SPListTemplateType.WebPartCatalog Or L.BaseTemplate = SPListTemplateType.WebTemplateCatalog Then
            Return False
        ElseIf L.BaseTemplate = SPListTemplateType.HomePageLibrary Then
            Return False
        ElseIf L.BaseTemplate = SPListTemplateType.DocumentLibrary Or L.BaseTemplate = SPListTemplateType.XMLForm Or _
            InStr(L.GetType.ToString, "SPDocumentLibrary") Or L.BaseTemplate = SPListTemplateType.PictureLibrary Or _
            InStr(L.GetType.ToString, "SPPictureLibrary") Then
            Return True
        Else
            Return False
        End If
' Every branch returns, so this label is reached only through an error; Resume Next then continues
' at the statement after the one that failed.
ErrorHandling:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "IsLibrary()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
Resume Next
    End Function
    ''' <summary>
    ''' Returns the first list whose root folder name matches sListName ignoring case, such as
    ''' "shared documents" for "Shared Documents"; Nothing when none match or on error.
    ''' </summary>
    Public Function GetListByInternalName(ByVal objWeb As SPWeb, ByVal sListName As String) As SPList
        On Error GoTo ErrorHandling
        Dim objLists As SPListCollection
        Dim objList As SPList
        objLists = objWeb.Lists
        ' IncludeRootFolder makes the collection load root folder data along with the lists, which
        ' the loop reads for each one.
        objLists.IncludeRootFolder = True
        For Each objList In objLists
            If String.Compare(objList.RootFolder.Name, sListName, True) = 0 Then
                objLists = Nothing
                Return objList
            End If
        Next
        objLists = Nothing
        Return Nothing
ErrorHandling:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListFromInternalName()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Return Nothing
    End Function
    ''' <summary>
    ''' Derives the list's URL segment from its default view URL; an empty DefaultViewUrl gives "".
    ''' </summary>
    Private Function GetListInternalName2(ByVal objList As SPList) As String
        Dim internalName As String = ""
        On Error GoTo ErrorHandling
        If objList.DefaultViewUrl <> "" Then
            internalName = objList.DefaultViewUrl
            ' Drops the view page: "/sites/a/Shared Documents/Forms/AllItems.aspx" becomes
            ' "/sites/a/Shared Documents/Forms". With no slash at all, Mid gets length -1, raises,
            ' and the handler returns "".
            internalName = Mid(internalName, 1, InStrRev(internalName, "/") - 1)
            ' Library views sit in a Forms subfolder, so one more level is stripped to reach
            ' "/sites/a/Shared Documents"; a list URL such as "/sites/a/Lists/Tasks" is left as
            ' is.
            If (internalName & "/").EndsWith("/Forms/") Then
                internalName = Mid(internalName, 1, InStrRev(internalName, "/") - 1)
            End If
            ' Keeps the text after the last slash, giving "Shared Documents" or "Tasks" in the
            ' examples above.
            internalName = Mid(internalName, InStrRev(internalName, "/") + 1)
        End If
        Return internalName
ErrorHandling:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListInternalName()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Return ""
    End Function
    ''' <summary>
    ''' Counts only the fields that CommonFunctions2.IsProperField2 accepts, so hidden or system
    ''' fields may be left out of the total; a list with no fields returns 0 without entering the
    ''' loop.
    ''' </summary>
    Private Function GetColCount(ByVal objList As SPList) As Integer
        On Error Resume Next
        Dim objField As SPField
        Dim objFields As SPFieldCollection
        Dim lCount As Integer = 0
        lCount = objList.Fields.Count
        If lCount = 0 Then
        Else
            lCount = 0
            objFields = objList.Fields
            For Each objField In objFields
                If CommonFunctions2.IsProperField2(objField) Then
                    lCount = lCount + 1
                End If
            Next
            objFields = Nothing
        End If
        System.GC.Collect()
        Return lCount
ErrorHandling:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetColCount()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        Return ""
    End Function
    ''' <summary>
    ''' Counts the list's role assignments whose member ID equals the ID of a user in
    ''' _currentWeb.Users. Users who get access only through a group assigned to the list are not
    ''' expanded or counted.
    ''' </summary>
    Private Function GetUserCount2(ByVal objList As SPList) As Long
        On Error GoTo ErrorHandling
        Dim lCount As Long = 0
        For Each objUser As SPUser In _currentWeb.Users
            For Each objRole As SPRoleAssignment In objList.RoleAssignments
                If objUser.ID = objRole.Member.ID Then
                    lCount = lCount + 1
                End If
            Next objRole
        Next objUser
        Return lCount
ErrorHandling:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetUserCount()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        ' On error this returns Nothing, which becomes 0 for a Long, so a partial count is
        ' discarded.
        Return Nothing
    End Function
    ''' <summary>
    ''' ReportName holds a numeric template id that is compared with the enum's value, so "101"
    ''' counts document libraries. Non-numeric text makes CDbl raise with no handler here, so the
    ''' error reaches the caller. The count is returned as text.
    ''' </summary>
    Public Function CountListsByTemplate(ByVal objLists As SPListCollection, ByVal ReportName As String) As String
        Dim sTemplate As String = ReportName
        Dim objList As SPList
        Dim lCount As Long = 0
        For Each objList In objLists
            ' Cancelling stops the loop and returns the count reached so far.
            If ShouldCancelCollection() Then Exit For
            If objList.BaseTemplate = CDbl(sTemplate) Then
                lCount = lCount + 1
            End If
        Next
        Return lCount
    End Function
    ''' <summary>
    ''' Checks the running account's rights on objWeb for the rights group that _reportLabel belongs
    ''' to. Any shortfall adds a row to UserPermErrorTable and sets the shared permission-error
    ''' flag.
    ''' </summary>
    Public Sub CheckListPermission2(ByVal objWeb As SPWeb)
        On Error GoTo ErrorHandling

        Dim tblComplete As DataTable = Nothing
        Dim AdpQuery As SqlDataAdapter = Nothing
        Dim sCheck As String = ""
        Dim sErrorMsg As String = ""

        ' Labels not listed in any Case skip the checks entirely, so no error row is written for
        ' them.
        Select Case _reportLabel
            Case "List Summary", "File Types", "Last Modified Items", "Version History"
                ' Within a group every check assigns the same full message, so the message lists
                ' all rights the group needs whichever one is missing; the checks only decide
                ' whether at least one is absent.
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.BrowseUserInfo) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information"
            Case "List General Settings", "Added Items", "Modified Items", "Deleted Items", "Newly Added Items", "List Item Summary", "Last Deleted Items", "List Workflow Settings", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages"
            Case "List Hits", "List Visits", "List Hits - Monthly Usage"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewUsageData) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - View Usage Data"
            Case "List Columns", "List Views"
                ' Column and view reports need only View Items, so their message lists just that
                ' right.
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) Then sErrorMsg = " - View Items"
            Case "List Permissions", "List Item Security", "Checked Out Documents (Library only)", "List Folders Security", "Audit Visited Items", "Audit Updated Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ManageLists) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewListItems) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.BrowseUserInfo) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
                If Not objWeb.DoesUserHavePermissions(SPBasePermissions.EnumeratePermissions) Then sErrorMsg = " - Manage Lists" & vbCrLf & " - View Items" & vbCrLf & " - Browse Directories" & vbCrLf & " - View Pages" & vbCrLf & " - Browse User Information" & vbCrLf & " - Enumerate Permissions"
        End Select
        If sErrorMsg <> "" Then
            ' Sets a flag shared through Pelvera.PELMEDOR.Common that a permission shortfall was
            ' found during this run.
            Pelvera.PELMEDOR.Common.GUserPermissionError = True
            tblComplete = Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM UserPermErrorTable", _connection, "", False)
            AdpQuery = New SqlDataAdapter("SELECT * FROM UserPermErrorTable", _connection)
            ' The command builder derives the INSERT statement from the adapter's SELECT, which
            ' Update needs to write the new row.
            Dim cmdQueryBuilder As SqlCommandBuilder = New SqlCommandBuilder(AdpQuery)

            AdpQuery.InsertCommand = cmdQueryBuilder.GetInsertCommand
            Dim row As DataRow = Nothing
            ' Fill loads the table's current rows into tblComplete, so the new row below uses the
            ' database's column schema.
            AdpQuery.Fill(tblComplete)
            If Not tblComplete Is Nothing Then
                row = tblComplete.NewRow()
                row("Web Application") = objWeb.Url
                ' Scope 3 records the single list's title, otherwise the template filter; sCheck
                ' keeps the same value for the log message.
                If _reportScope = 3 Then
                    sCheck = _currentList.Title
                    row("Web URL") = _currentList.Title
                Else
                    sCheck = _listTemplateFilter
                    row("Web URL") = _listTemplateFilter
                End If
                ' The resolution names the Windows account this process runs under, taken from
                ' Environment, plus the rights list built above.
                row("Resolution") = "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at Site level and List level:" & vbCrLf & sErrorMsg
                tblComplete.Rows.Add(row)
                If row IsNot Nothing Then
                    row = Nothing
                End If
                ' Update sends the new row, which is in Added state, to the database through the
                ' generated InsertCommand.
                AdpQuery.Update(tblComplete)
            End If

            If cmdQueryBuilder IsNot Nothing Then
                cmdQueryBuilder.Dispose()
                cmdQueryBuilder = Nothing
            End If
            ' A log entry is written only when _isScheduledTask is set. It falls back to the web URL
            ' when no list title or filter was recorded.
            If _isScheduledTask Then
                If sCheck = "" Then sCheck = objWeb.Url
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CheckListPermission()", "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at Site level and List level:" & vbCrLf & sErrorMsg & "(URL-" & sCheck & ")")
            End If
        End If

NoDataFound:
        If tblComplete IsNot Nothing Then
            tblComplete.Dispose()
            tblComplete = Nothing
        End If
        If AdpQuery IsNot Nothing Then
            AdpQuery.Dispose()
            AdpQuery = Nothing
        End If
        ' The web passed in is closed and disposed here, so callers must not use objWeb after this
        ' call returns.
        If objWeb IsNot Nothing Then
            objWeb.Close()
            objWeb.Dispose()
            objWeb = Nothing
        End If
        Exit Sub
' Resume Next goes back to the statement after the failing one, so an error partway through still
' lets the rest of the method, including cleanup, run.
ErrorHandling:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CheckListPermission()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        Resume Next
    End Sub

End Class
