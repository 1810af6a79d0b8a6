' Walks the lists of a SharePoint web, and when the report scope is 1 those of every web beneath
' it, handing each chosen list to the writer that matches the current report label. Which lists
' are chosen depends on _listTemplateFilter: "All" takes every list except three gallery types,
' while any other value is read as one or more list template names separated by "|". The writers
' are members of the same partial class, and some read shared fields such as _currentWeb,
' _currentList and the item caches, which this method sets just before the call. Cancellation is
' polled between lists, templates and child webs, and a runtime error is logged and skipped so the
' walk carries on.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Partial Public Class AuditReportGenerator
    Implements IPermissionReporter
    ''' <summary>
    ''' Recursive per-web step: listCol is expected to be the list collection of sWeb. Child webs
    ''' opened during the recursion are disposed here, while sWeb itself is left to the caller.
    ''' </summary>
    Private Sub EnumerateLists2(ByVal sWeb As SPWeb, ByVal listCol As SPListCollection)
        ' Unstructured handling: any failing statement jumps to CheckError, which logs and resumes
        ' at the following statement, so one bad list or writer call does not end the walk of the
        ' remaining lists and webs.
        On Error GoTo CheckError
        Dim foundValue As Boolean = False
        Dim sList As SPList
        ' A Nothing web produces no rows and no recursion.
        If Not sWeb Is Nothing Then
            ' A web whose URL this check rejects is skipped entirely, child webs included, because
            ' the recursion below sits inside this If.
            If CommonFunctions2.IsValidUrl(sWeb.Url, _isScheduledTask, False, Nothing) Then
                ' Only the exact value "All" takes the unfiltered path; any other value, even a
                ' single template name, goes through the template lookup in the Else branch.
                If Me._listTemplateFilter = "All" Then
                    For Each sList In listCol
                        If foundValue Then
                            Exit Sub
                        End If
                        ' Polled before each list so a cancel request takes effect between lists
                        ' rather than after the whole web has been written.
                        If Me.ShouldCancelCollection() Then
                            Exit Sub
                        End If
                        ' Site template, list template and Web Part galleries are left out on this
                        ' path; the filtered path applies no such exclusion.
                        If Not sList.BaseTemplate = SPListTemplateType.WebTemplateCatalog And Not sList.BaseTemplate = SPListTemplateType.ListTemplateCatalog And Not sList.BaseTemplate = SPListTemplateType.WebPartCatalog Then
                            ' Report labels must match these strings exactly; a label with no Case
                            ' writes nothing for the list. The filtered branch repeats this
                            ' Select, so a new label usually has to be added to both.
                            Select Case Me._reportLabel
                                Case "List Inventory"
                                    SaveListInventory(sWeb, sList)
                                Case "List Item Inventory"
                                    SaveListItemInventory(sWeb, sList)
                                Case "List Summary"
                                    SaveListSummary(sWeb, sList)
                                Case "List General Settings"
                                    WriteListGeneralSettings(sWeb, sList)
                                Case "List Views"
                                    WriteListViews(sWeb, sList)
                                Case "List Columns"
                                    WriteListColumns(sWeb, sList)
                                Case "File Types"
                                    WriteListFileTypes(sWeb, sList)
                                Case "List Permissions"
                                    WriteListRoleAssignments(sWeb, sList, False)
                                Case "Effective Permissions of lists", "Effective Permissions of list items"
                                    WriteListEffectivePermissions(sWeb, sList)
                                Case "List Workflow Settings"
                                    WriteWorkflowSettings(sWeb, sList)
                                Case "List Hits"
                                    WriteListHitsInfo(sWeb, sList)
                                Case "List Visits"
                                    ' GetListLastDeletedItems takes no arguments and reads
                                    ' _currentWeb, _currentList and the three caches. They must
                                    ' all be set before the call. The web is the caller's, so it
                                    ' is not closed here.
                                    If Not _currentWeb Is Nothing Then
                                        _currentWeb = Nothing
                                    End If
                                    If Not _currentList Is Nothing Then
                                        _currentList = Nothing
                                    End If
                                    _currentWeb = sWeb
                                    _currentList = sList
                                    ' Fresh tables for every list, so names and URLs looked up for
                                    ' one list never carry over to the next.
                                    _itemNameByUrl = New Hashtable
                                    _itemNameById = New Hashtable
                                    _itemUrlCache = New Hashtable
                                    GetListLastDeletedItems()
                                    ' Released after the call so the caches of the last list are
                                    ' not held for the rest of the walk.
                                    _itemNameByUrl = Nothing
                                    _itemNameById = Nothing
                                    _itemUrlCache = Nothing
                                ' The plain label and the six status-specific labels all go to the
                                ' same method with the same arguments.
                                Case "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                                    ProcessWorkflowStatuses(sWeb, sList)
                                Case "List Folders Security"
                                    WriteListFoldersSecurity(sWeb, sList, sList.RootFolder)
                                Case "Checked Out Documents (Library only)"
                                    WriteCheckedOutDocumentsToDb(sWeb, sList.RootFolder)
                                Case "List Item Summary"
                                    Dim listIsLibrary As Boolean = False
                                    ' IsLibrary2 picks the item writer: libraries go through
                                    ' WriteItems, other lists through WriteItemsWithAttachments.
                                    listIsLibrary = Me.IsLibrary2(sList)
                                    If listIsLibrary Then
                                        WriteItems(sWeb, sList)
                                    Else
                                        WriteItemsWithAttachments(sWeb, sList)
                                    End If
                                Case "List Item Security"
                                    WriteListItemSecurity(sWeb, sList)
                                Case "Version History"
                                    WriteVersionHistoryToDb(sWeb, sList, sList.RootFolder)
                                Case "Audit Visited Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed"
                                    Dim auditEventType As SPAuditEventType
                                    ' Err is cleared first so a leftover error from an earlier
                                    ' statement is not read as a failure of this lookup.
                                    Err.Clear()
                                    ' The report label itself is the lookup key here, unlike the
                                    ' cases below, which pass fixed labels.
                                    auditEventType = CommonFunctions2.GetAuditEventType(Me._reportLabel)
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateLists() - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                    Else
                                        GenerateAuditReport(sWeb, sList, auditEventType)
                                    End If
                                Case "Audit Custom Events"
                                    Dim auditEventType As SPAuditEventType
                                    Err.Clear()
                                    ' The fixed label is passed both to the lookup and to
                                    ' WriteAuditEntries.
                                    auditEventType = CommonFunctions2.GetAuditEventType("Audit Custom Events")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                    Else
                                        WriteAuditEntries(sWeb, sList, auditEventType, "Audit Custom Events")
                                    End If
                                ' One label yields three reports in order: created, updated, then
                                ' deleted items. Each lookup is cleared and checked on its own, so
                                ' a failed lookup for one event type still lets the other two run.
                                Case "Audit Item Actions"
                                    Dim auditEventType As SPAuditEventType
                                    Err.Clear()
                                    auditEventType = CommonFunctions2.GetAuditEventType("Audit Created Items")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                    Else
                                        FillAuditReport(sWeb, sList, auditEventType, "Audit Created Items")
                                    End If
                                    Err.Clear()
                                    auditEventType = CommonFunctions2.GetAuditEventType("Audit Updated Items")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                    Else
                                        FillAuditReport(sWeb, sList, auditEventType, "Audit Updated Items")
                                    End If
                                    Err.Clear()
                                    auditEventType = CommonFunctions2.GetAuditEventType("Audit Deleted Items")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                    Else
                                        FillAuditReport(sWeb, sList, auditEventType, "Audit Deleted Items")
                                    End If
                            End Select
                        End If
                    Next
                Else
                    ' Filtered path: each name in the filter is looked up among the web's list
                    ' templates to get its numeric template type, and lists are then matched on
                    ' that number.
                    Dim listTemplateType As String = ""
                    Dim listTemplate As SPListTemplate
                    Dim listTemplates As SPListTemplateCollection
                    listTemplates = sWeb.ListTemplates
                    Dim arrTemp() As String
                    ' For example, "Document Library|Announcements" splits into two names, each
                    ' compared with every template name of the web.
                    If Me._listTemplateFilter.Contains("|") Then
                        arrTemp = Me._listTemplateFilter.Split("|"c)
                    Else
                        ' ReDim arrTemp(1) creates two slots, 0 and 1; the whole filter goes in
                        ' slot 0 and slot 1 stays Nothing.
                        ReDim arrTemp(1)
                        arrTemp(0) = Me._listTemplateFilter
                    End If
                    ' Outer loop over templates, inner over filter names, and the full list
                    ' collection is scanned for every match, so a name given twice in the filter
                    ' makes its lists be processed twice.
                    For Each listTemplate In listTemplates
                        ' Checked per template as well, since the template scan runs even for webs
                        ' where no list matches.
                        If Me.ShouldCancelCollection() Then
                            Exit Sub
                        End If
                        Dim j As Integer
                        For j = 0 To arrTemp.Length - 1
                            If listTemplate.Name = arrTemp(j) Then
                                ' CType on the enum yields its underlying number as text, for
                                ' example "101", which is parsed back into a number in the
                                ' comparison below.
                                listTemplateType = CType(listTemplate.Type, String)
                                For Each sList In listCol
                                    If foundValue Then
                                        Exit Sub
                                    End If
                                    If Me.ShouldCancelCollection() Then
                                        Exit Sub
                                    End If
                                    ' Both sides end up numeric: the list's base template as
                                    ' Integer against the stored text as Double, so 101 matches
                                    ' 101.0.
                                    If CType(sList.BaseTemplate, Integer) = CType(listTemplateType, Double) Then
                                        ' Parallel to the Select in the "All" branch, with these
                                        ' differences: "Audit Updated Items" is handled as a
                                        ' single audit label, the plain "List Workflow Status"
                                        ' label has no Case, and checked-out documents go through
                                        ' CollectCheckedOutDocumentsReport2 with the list rather
                                        ' than through the root folder.
                                        Select Case Me._reportLabel
                                            Case "List Inventory"
                                                SaveListInventory(sWeb, sList)
                                            Case "List Item Inventory"
                                                SaveListItemInventory(sWeb, sList)
                                            Case "List Summary"
                                                SaveListSummary(sWeb, sList)
                                            Case "List General Settings"
                                                WriteListGeneralSettings(sWeb, sList)
                                            Case "List Views"
                                                WriteListViews(sWeb, sList)
                                            Case "List Columns"
                                                WriteListColumns(sWeb, sList)
                                            Case "File Types"
                                                WriteListFileTypes(sWeb, sList)
                                            Case "List Permissions"
                                                WriteListRoleAssignments(sWeb, sList, False)
                                            Case "Effective Permissions of lists", "Effective Permissions of list items"
                                                WriteListEffectivePermissions(sWeb, sList)
                                            Case "List Workflow Settings"
                                                WriteWorkflowSettings(sWeb, sList)
                                            Case "List Hits"
                                                WriteListHitsInfo(sWeb, sList)
                                            Case "List Visits"
                                                If Not _currentWeb Is Nothing Then
                                                    _currentWeb = Nothing
                                                End If
                                                If Not _currentList Is Nothing Then
                                                    _currentList = Nothing
                                                End If
                                                _currentWeb = sWeb
                                                _currentList = sList
                                                _itemNameByUrl = New Hashtable
                                                _itemNameById = New Hashtable
                                                _itemUrlCache = New Hashtable
                                                GetListLastDeletedItems()
                                                _itemNameByUrl = Nothing
                                                _itemNameById = Nothing
                                                _itemUrlCache = Nothing
                                            Case "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                                                ProcessWorkflowStatuses(sWeb, sList)
                                            Case "List Item Summary"
                                                Dim listIsLibrary As Boolean = False
                                                listIsLibrary = Me.IsLibrary2(sList)
                                                If listIsLibrary Then
                                                    WriteItems(sWeb, sList)
                                                Else
                                                    WriteItemsWithAttachments(sWeb, sList)
                                                End If
                                            Case "List Item Security"
                                                WriteListItemSecurity(sWeb, sList)
                                            Case "Version History"
                                                WriteVersionHistoryToDb(sWeb, sList, sList.RootFolder)
                                            Case "List Folders Security"
                                                WriteListFoldersSecurity(sWeb, sList, sList.RootFolder)
                                            Case "Audit Visited Items", "Audit Updated Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed"
                                                Dim auditEventType As SPAuditEventType
                                                Err.Clear()
                                                auditEventType = CommonFunctions2.GetAuditEventType(Me._reportLabel)
                                                If Not Err.Number = 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateLists() - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                                Else
                                                    GenerateAuditReport(sWeb, sList, auditEventType)
                                                End If
                                            Case "Audit Custom Events"
                                                Dim auditEventType As SPAuditEventType
                                                Err.Clear()
                                                auditEventType = CommonFunctions2.GetAuditEventType("Audit Custom Events")
                                                If Not Err.Number = 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                                Else
                                                    WriteAuditEntries(sWeb, sList, auditEventType, "Audit Custom Events")
                                                End If
                                            Case "Checked Out Documents (Library only)"
                                                CollectCheckedOutDocumentsReport2(sWeb, sList)
                                            Case "Audit Item Actions"
                                                Dim auditEventType As SPAuditEventType
                                                Err.Clear()
                                                auditEventType = CommonFunctions2.GetAuditEventType("Audit Created Items")
                                                If Not Err.Number = 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                                Else
                                                    FillAuditReport(sWeb, sList, auditEventType, "Audit Created Items")
                                                End If
                                                Err.Clear()
                                                auditEventType = CommonFunctions2.GetAuditEventType("Audit Updated Items")
                                                If Not Err.Number = 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                                Else
                                                    FillAuditReport(sWeb, sList, auditEventType, "Audit Updated Items")
                                                End If
                                                Err.Clear()
                                                auditEventType = CommonFunctions2.GetAuditEventType("Audit Deleted Items")
                                                If Not Err.Number = 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                                                Else
                                                    FillAuditReport(sWeb, sList, auditEventType, "Audit Deleted Items")
                                                End If
                                        End Select
                                    End If
                                Next
                                ' Reset after each matched name so the next match starts without
                                ' the previous type.
                                listTemplateType = ""
                            End If
                        Next
                    Next
                End If
                ' Scope 1 recurses into child webs; any other value stops at this web.
                If _reportScope = 1 Then
                    Dim subWeb As SPWeb
                    ' Each child web from Webs is a new SPWeb opened by this enumeration, so it is
                    ' disposed here, both after its lists are done and before a cancel exit.
                    For Each subWeb In sWeb.Webs
                        If foundValue Then
                            Exit Sub
                        End If
                        ' On cancel the child web is disposed before leaving, as no other code in
                        ' this method will release it.
                        If Me.ShouldCancelCollection() Then
                            subWeb.Dispose()
                            Exit Sub
                        End If
                        Dim subSPListCollection As SPListCollection
                        subSPListCollection = subWeb.Lists
                        ' The child is handled exactly like sWeb, with its own filter pass and its
                        ' own child webs, so the walk covers the whole tree below the starting
                        ' web, depth first.
                        If Not subSPListCollection Is Nothing Then
                            EnumerateLists2(subWeb, subSPListCollection)
                        End If
                        If Not subWeb Is Nothing Then
                            subWeb.Close()
                            subWeb.Dispose()
                            subWeb = Nothing
                        End If
                        ' Forces a collection after each child web so objects from the finished
                        ' child can be reclaimed before the next one is opened.
                        GC.Collect()
                    Next
                End If
            End If
        End If
        ' Normal exit stays above the label so a successful run does not fall into the handler.
        Exit Sub
CheckError:
        ' Writes the error number, description and web URL, tab-separated, under the
        ' "ListReportCategory" log category.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "EnumerateLists()", Err.Number & vbTab & Err.Description & vbTab & sWeb.Url)
        ' Resume Next continues with the statement after the one that failed, so inside the loops
        ' the walk moves on to the next list or web instead of stopping.
        Resume Next
    End Sub
End Class
