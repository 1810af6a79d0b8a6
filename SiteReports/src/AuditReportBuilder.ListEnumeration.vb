' Walks the lists of a SharePoint web and passes each list to the report writer chosen by the
' _reportLabel field, so one traversal serves every list-level report. Lists are selected in one
' of two ways. Either every list is taken except the site template, list template and Web Part
' galleries, or only lists built on the template names held in _listTemplateNames. When _scopeMode
' is 1, the same walk repeats depth-first through subwebs. The filter fields, the stop check
' _internalStopProcess and the writers are class state that must be set before the walk starts.
' Errors are logged and skipped rather than raised, so one bad list or web does not end the run.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' oSPListCollection is enumerated as given rather than read from oWeb; the recursive call
    ''' passes the subweb's own Lists. sSiteOriginalList reaches only WriteListUserPermissions, and
    ''' sSiteOriginalWeb is only forwarded to the recursive call. oWeb is never closed here, so it
    ''' stays owned by the caller.
    ''' </summary>
    Private Sub EnumerateLists2(ByVal oWeb As SPWeb, ByVal oSPListCollection As SPListCollection,
    Optional ByVal sSiteOriginalWeb As SPWeb = Nothing, Optional ByVal sSiteOriginalList As SPList = Nothing)
        ' With this handler, a runtime error anywhere in the body is logged with oWeb's URL and
        ' execution resumes at the statement after the failing one. A failure inside one writer
        ' therefore skips just that call, and the loop carries on with the next list.
        On Error GoTo Err_Handler
        ' bAllLists starts False and is read before each list and each subweb. In this method it
        ' is handed only to WriteListRoleAssignments in the "All" branch, so the early exits on it
        ' can fire only if that call changes it.
        Dim bAllLists As Boolean = False
        If oWeb IsNot Nothing Then
            ' A web whose URL fails the IsValidUrl check, which also receives _daysRangeLocked, is
            ' skipped whole, including its subwebs, because the subweb recursion sits inside this
            ' block.
            If CommonFunctions2.IsValidUrl(oWeb.Url, _daysRangeLocked, False, Nothing) Then

                Dim oList As SPList
                ' Only the exact text "All" selects every list; any other value is read as one or
                ' more template names.
                If _listTemplateNames = "All" Then
                    For Each oList In oSPListCollection
                        If bAllLists = True Then Exit Sub
                        ' Checked before every list, so a stop request ends this web's walk at
                        ' once, and the check before each subweb carries it up through the parent
                        ' calls.
                        If _internalStopProcess() Then Exit Sub
                        ' Skips the site template, list template and Web Part galleries; this
                        ' filter exists only in the "All" branch, and the template-name branch
                        ' below has no such exclusion.
                        If oList.BaseTemplate <> SPListTemplateType.WebTemplateCatalog And oList.BaseTemplate <> SPListTemplateType.ListTemplateCatalog And oList.BaseTemplate <> SPListTemplateType.WebPartCatalog Then
                            ' A label that matches none of these Case strings produces nothing for
                            ' the list, without any log entry.
                            Select Case _reportLabel
                                Case "List Summary"
                                    WriteListSummary(oWeb, oList)
                                Case "List General Settings"
                                    WriteListGeneralSettings(oWeb, oList)
                                Case "List Views"
                                    WriteListViews(oWeb, oList)
                                Case "List Columns"
                                    WriteListColumns(oWeb, oList)
                                Case "File Types"
                                    WriteListFileTypes(oWeb, oList)
                                Case "List Permissions"
                                    ' This is the only call that receives bAllLists; the
                                    ' template-name branch passes a literal False instead.
                                    WriteListRoleAssignments(oWeb, oList, bAllLists)
                                Case "List Workflow Settings"
                                    WriteWorkflowSettings(oWeb, oList)
                                Case "List Hits"
                                    WriteListHitsToDatabase(oWeb, oList)
                                Case "List Inventory"
                                    WriteListInventoryInfo(oWeb, oList)
                                Case "List Visits"
                                    ' GetListLastDeletedItemsInformation2 takes no arguments, so
                                    ' the web and list it works on are handed over through the
                                    ' _web and _list fields, which are set here for each list in
                                    ' turn.
                                    If _web IsNot Nothing Then
                                        _web = Nothing
                                    End If
                                    If _list IsNot Nothing Then
                                        _list = Nothing
                                    End If
                                    _web = oWeb
                                    _list = oList

                                    ' Fresh caches for each list keep entries from one list out of
                                    ' the next. They are released right after the call, and
                                    ' because the error handler resumes at the next statement,
                                    ' they are released even when the call fails.
                                    _titleByUrlCache = New Hashtable
                                    _folderCache = New Hashtable
                                    _urlCache = New Hashtable
                                    GetListLastDeletedItemsInformation2()
                                    _titleByUrlCache = Nothing
                                    _folderCache = Nothing
                                    _urlCache = Nothing

                                Case "List Workflow Status"
                                    WriteWorkflowStatuses(oWeb, oList)
                                Case "Effective Permissions of lists", "Effective Permissions of list items"
                                    ' _permissionTargets takes one of three forms. The exact
                                    ' phrase, in any letter case, reports on all users and groups
                                    ' through WriteListUserPermissions, which takes the list first
                                    ' and also gets sSiteOriginalList. Otherwise it is either a
                                    ' semicolon-separated set of names or a single name.
                                    If String.Equals(_permissionTargets, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                                        WriteListUserPermissions(oList, oWeb, sSiteOriginalList)
                                    ElseIf _permissionTargets.Contains(";") Then
                                        ' For example "alpha;beta" splits into two entries and the
                                        ' matching writer runs once for each. A trailing semicolon
                                        ' adds an empty last entry, which is passed on like the
                                        ' others.
                                        Dim arrUsers() As String = Split(_permissionTargets, ";")
                                        For intUsers = 0 To UBound(arrUsers)
                                            ' The label is tested again inside the loop because
                                            ' this Case covers two labels. Lists go to
                                            ' WriteListPermissions and list items to
                                            ' WriteItemEffectivePermissionsInfoIntoDB2, both with
                                            ' an empty fourth argument.
                                            If _reportLabel = "Effective Permissions of lists" Then
                                                WriteListPermissions(oWeb, oList, arrUsers(intUsers), "")
                                            ElseIf _reportLabel = "Effective Permissions of list items" Then
                                                WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, arrUsers(intUsers), "")
                                            End If
                                        Next
                                    Else
                                        If _reportLabel = "Effective Permissions of lists" Then
                                            WriteListPermissions(oWeb, oList, _permissionTargets, "")
                                        ElseIf _reportLabel = "Effective Permissions of list items" Then
                                            WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, _permissionTargets, "")
                                        End If
                                    End If
                                ' All six status labels call the same writer as "List Workflow
                                ' Status"; this dispatch does not pass the chosen status along, so
                                ' any narrowing by status has to happen inside
                                ' WriteWorkflowStatuses.
                                Case "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                                    WriteWorkflowStatuses(oWeb, oList)
                                Case "Checked Out Documents (Library only)"
                                    ' The folder-based reports here, for folder security and
                                    ' version history, each start from the list's root folder and
                                    ' receive it as their starting point.
                                    CollectFolderDocuments(oWeb, oList.RootFolder)
                                Case "List Folders Security"
                                    WriteFolderSecurity(oWeb, oList, oList.RootFolder)
                                Case "List Item Security"
                                    WriteListItemsSecurity(oWeb, oList)
                                Case "List Item Summary"
                                    Dim bReturn As Boolean = False
                                    ' IsLibrary2 decides the layout: lists for which it returns
                                    ' True go to the flat summary writer, and all others go to
                                    ' WriteListItemSummary.
                                    bReturn = IsLibrary2(oList)
                                    If bReturn = True Then
                                        WriteListItemSummaryFlat(oWeb, oList)
                                    Else

                                        WriteListItemSummary(oWeb, oList)
                                    End If

                                Case "List Item Inventory"
                                    WriteListItemInventory(oWeb, oList)

                                Case "Version History"
                                    WriteFolderVersions(oWeb, oList, oList.RootFolder)
                                ' These ten labels map one-to-one to audit event types by name
                                ' through AuditEventTypeFromName, and BuildAuditRows writes rows
                                ' for that single type.
                                Case "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed"
                                    ' Err is cleared so that the Err.Number test after the lookup
                                    ' is not set off by an error left over from an earlier
                                    ' statement in the walk.
                                    Err.Clear()
                                    Dim eEventType As SPAuditEventType = CommonFunctions2.AuditEventTypeFromName(_reportLabel)

                                    ' A nonzero Err.Number is logged with the URL of the _web
                                    ' field rather than oWeb, and no audit rows are built for this
                                    ' list.
                                    If Err.Number Then
                                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateLists() - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                    Else
                                        BuildAuditRows(oWeb, oList, eEventType)
                                    End If

                                ' Custom events go through ExportAuditEvents instead of
                                ' BuildAuditRows, with the label passed explicitly.
                                Case "Audit Custom Events"
                                    Err.Clear()
                                    Dim eEventType As SPAuditEventType = CommonFunctions2.AuditEventTypeFromName("Audit Custom Events")
                                    If Err.Number Then
                                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                    Else
                                        ExportAuditEvents(oWeb, oList, eEventType, "Audit Custom Events")
                                    End If
                                ' Combines three audit passes in a fixed order: created, then
                                ' updated, then deleted items. Each pass is written by
                                ' BuildAuditReport under its own label, and a failed lookup for
                                ' one type skips only that pass.
                                Case "Audit Item Actions"
                                    Err.Clear()
                                    Dim eEventType As SPAuditEventType = CommonFunctions2.AuditEventTypeFromName("Audit Created Items")
                                    If Err.Number Then
                                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                    Else
                                        BuildAuditReport(oWeb, oList, eEventType, "Audit Created Items")
                                    End If

                                    eEventType = CommonFunctions2.AuditEventTypeFromName("Audit Updated Items")
                                    If Err.Number Then
                                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                    Else
                                        BuildAuditReport(oWeb, oList, eEventType, "Audit Updated Items")
                                    End If
                                    eEventType = CommonFunctions2.AuditEventTypeFromName("Audit Deleted Items")
                                    If Err.Number Then
                                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                    Else
                                        BuildAuditReport(oWeb, oList, eEventType, "Audit Deleted Items")
                                    End If
                            End Select
                        End If
                        ' Drops the reference at the end of each pass; For Each assigns the next
                        ' list at the top of the loop.
                        oList = Nothing
                    Next

                Else
                    ' Holds the matched template's Type as text. The comparison with BaseTemplate
                    ' below relies on VB converting between the enum value and this string.
                    Dim lTemplateID As String = ""

                    Dim oSPListTemplateCollection As SPListTemplateCollection
                    Dim oSPListTemplate As SPListTemplate

                    ' Names are matched against oWeb's own template collection, so a name selects
                    ' lists only on webs whose ListTemplates contain a template with that name.
                    oSPListTemplateCollection = oWeb.ListTemplates

                    Dim arrTemplates() As String
                    ' Names are separated by "|"; for example "Document Library|Tasks" gives two
                    ' names, each looked up on its own.
                    If _listTemplateNames.Contains("|") = True Then
                        arrTemplates = _listTemplateNames.Split("|")
                    Else
                        ' ReDim arrTemplates(1) creates two slots, 0 and 1. The single name fills
                        ' slot 0, slot 1 stays Nothing, and the loop below compares each template
                        ' against both.
                        ReDim arrTemplates(1)
                        arrTemplates(0) = _listTemplateNames
                    End If
                    Dim indexVal As Integer
                    ' The outer loop runs over templates and the inner loop over requested names.
                    ' Each template whose Name equals a requested name triggers a full scan of the
                    ' lists, so a name repeated in _listTemplateNames repeats that scan and its
                    ' writer calls.
                    For Each oSPListTemplate In oSPListTemplateCollection
                        If _internalStopProcess() Then Exit Sub
                        For indexVal = 0 To arrTemplates.Length - 1
                            If oSPListTemplate.Name = arrTemplates(indexVal) Then
                                lTemplateID = oSPListTemplate.Type
                                For Each oList In oSPListCollection
                                    If bAllLists = True Then Exit Sub
                                    If _internalStopProcess() Then Exit Sub
                                    ' Lists are picked by BaseTemplate alone, so every list built
                                    ' on the matched template type is reported, whatever its
                                    ' title, gallery lists included.
                                    If oList.BaseTemplate = lTemplateID Then
                                        ' This Select Case repeats the cases of the "All" branch,
                                        ' so a new report label has to be added in both places to
                                        ' work with either list selection.
                                        Select Case _reportLabel
                                            Case "List Summary"
                                                WriteListSummary(oWeb, oList)
                                            Case "List General Settings"
                                                WriteListGeneralSettings(oWeb, oList)
                                            Case "List Views"
                                                WriteListViews(oWeb, oList)
                                            Case "List Columns"
                                                WriteListColumns(oWeb, oList)
                                            Case "File Types"
                                                WriteListFileTypes(oWeb, oList)
                                            Case "List Permissions"
                                                ' Unlike the "All" branch, bAllLists is not passed
                                                ' here, so the early exits on it cannot fire in this
                                                ' branch.
                                                WriteListRoleAssignments(oWeb, oList, False)
                                            Case "List Workflow Settings"
                                                WriteWorkflowSettings(oWeb, oList)
                                            Case "List Hits"
                                                WriteListHitsToDatabase(oWeb, oList)

                                            Case "List Inventory"
                                                WriteListInventoryInfo(oWeb, oList)

                                            Case "List Item Inventory"

                                                WriteListItemInventory(oWeb, oList)

                                            ' Uses the same field handoff and per-list caches as
                                            ' the "All" branch, for the same reason.
                                            Case "List Visits"
                                                If _web IsNot Nothing Then
                                                    _web = Nothing
                                                End If
                                                If _list IsNot Nothing Then
                                                    _list = Nothing
                                                End If
                                                _web = oWeb
                                                _list = oList

                                                _titleByUrlCache = New Hashtable
                                                _folderCache = New Hashtable
                                                _urlCache = New Hashtable
                                                GetListLastDeletedItemsInformation2()
                                                _titleByUrlCache = Nothing
                                                _folderCache = Nothing
                                                _urlCache = Nothing

                                            Case "List Workflow Status"
                                                WriteWorkflowStatuses(oWeb, oList)
                                            Case "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                                                WriteWorkflowStatuses(oWeb, oList)
                                            Case "Checked Out Documents (Library only)"
                                                CollectFolderDocuments(oWeb, oList.RootFolder)
                                            Case "List Folders Security"
                                                WriteFolderSecurity(oWeb, oList, oList.RootFolder)
                                            Case "List Item Security"
                                                WriteListItemsSecurity(oWeb, oList)
                                            Case "List Item Summary"
                                                Dim bReturn As Boolean = False
                                                bReturn = IsLibrary2(oList)
                                                If bReturn = True Then
                                                    WriteListItemSummaryFlat(oWeb, oList)
                                                Else
                                                    WriteListItemSummary(oWeb, oList)
                                                End If
                                            Case "Effective Permissions of lists", "Effective Permissions of list items"
                                                If String.Equals(_permissionTargets, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                                                    WriteListUserPermissions(oList, oWeb, sSiteOriginalList)
                                                ElseIf _permissionTargets.Contains(";") Then
                                                    Dim arrUsers() As String = Split(_permissionTargets, ";")
                                                    For intUsers = 0 To UBound(arrUsers)
                                                        If _reportLabel = "Effective Permissions of lists" Then
                                                            WriteListPermissions(oWeb, oList, arrUsers(intUsers), "")
                                                        ElseIf _reportLabel = "Effective Permissions of list items" Then
                                                            WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, arrUsers(intUsers), "")
                                                        End If
                                                    Next
                                                Else
                                                    If _reportLabel = "Effective Permissions of lists" Then
                                                        WriteListPermissions(oWeb, oList, _permissionTargets, "")
                                                    ElseIf _reportLabel = "Effective Permissions of list items" Then
                                                        WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, _permissionTargets, "")
                                                    End If
                                                End If
                                            Case "Version History"
                                                WriteFolderVersions(oWeb, oList, oList.RootFolder)

                                            ' The audit cases behave exactly as in the "All"
                                            ' branch, including logging lookup failures with the
                                            ' _web field's URL.
                                            Case "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed"
                                                Err.Clear()
                                                Dim eEventType As SPAuditEventType = CommonFunctions2.AuditEventTypeFromName(_reportLabel)
                                                If Err.Number Then
                                                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateLists() - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                                Else
                                                    BuildAuditRows(oWeb, oList, eEventType)
                                                End If

                                            Case "Audit Custom Events"
                                                Err.Clear()
                                                Dim eEventType As SPAuditEventType = CommonFunctions2.AuditEventTypeFromName("Audit Custom Events")
                                                If Err.Number Then
                                                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                                Else
                                                    ExportAuditEvents(oWeb, oList, eEventType, "Audit Custom Events")
                                                End If
                                            ' Runs the same three passes in the same order,
                                            ' created, updated and deleted, as the "All" branch
                                            ' does.
                                            Case "Audit Item Actions"
                                                Err.Clear()
                                                Dim eEventType As SPAuditEventType = CommonFunctions2.AuditEventTypeFromName("Audit Created Items")
                                                If Err.Number Then
                                                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                                Else
                                                    BuildAuditReport(oWeb, oList, eEventType, "Audit Created Items")
                                                End If

                                                eEventType = CommonFunctions2.AuditEventTypeFromName("Audit Updated Items")
                                                If Err.Number Then
                                                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                                Else
                                                    BuildAuditReport(oWeb, oList, eEventType, "Audit Updated Items")
                                                End If
                                                eEventType = CommonFunctions2.AuditEventTypeFromName("Audit Deleted Items")
                                                If Err.Number Then
                                                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                                                Else
                                                    BuildAuditReport(oWeb, oList, eEventType, "Audit Deleted Items")
                                                End If

                                        End Select
                                    End If
                                Next
                                ' Cleared after each matched template so the next match sets its
                                ' own ID.
                                lTemplateID = ""

                            End If
                        Next
                    Next
                End If
                ' With _scopeMode 1 the walk descends into each direct subweb, and the recursive
                ' call repeats this check, so nested subwebs are reached depth-first.
                If _scopeMode = 1 Then
                    Dim oWebNew As SPWeb
                    For Each oWebNew In oWeb.Webs

                        ' Checked before each subweb. When a nested call returns because of a
                        ' stop, the parent disposes that subweb, and on its next subweb this check
                        ' closes it and exits, so the stop unwinds every level.
                        If bAllLists = True OrElse _internalStopProcess() Then
                            oWebNew.Close()
                            oWebNew.Dispose()
                            Exit Sub
                        End If
                        Dim oSPListCollection1 As SPListCollection
                        ' The subweb's own Lists collection is passed in, while the original web
                        ' and list arguments are carried down unchanged.
                        oSPListCollection1 = oWebNew.Lists
                        EnumerateLists2(oWebNew, oSPListCollection1, sSiteOriginalWeb, sSiteOriginalList)
                        ' Each SPWeb taken from oWeb.Webs is closed and disposed here once its
                        ' walk ends, whereas oWeb itself is left to the caller.
                        If oWebNew IsNot Nothing Then
                            oWebNew.Close()
                            oWebNew.Dispose()
                            oWebNew = Nothing
                        End If

                    Next
                End If
            End If
        End If

        ' Keeps normal completion from falling through into the error handler.
        Exit Sub
Err_Handler:
        ' Logs under the category "ListReportCategory", with the error number, description and URL
        ' of the web being walked separated by tabs.
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateLists()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        ' Resume Next continues with the statement after the failed one, so an error never stops
        ' the walk.
        Resume Next

    End Sub
End Class
