' Copies SharePoint audit entries for one web into a report table, one method per report type:
' page visits, deleted sites or webs, deleted lists, searches, group creation or deletion, and
' group membership changes. Each method loops over the entries in the same way: check for
' cancellation, raise the shared _processedCount2, and in most methods filter the entry. It then
' fills a row with the web, details from the entry or its event data, the local time and the
' acting user, adds the row to _reportTable and calls _reportAdapter.Update at once. The caller
' must give _reportTable the columns each method writes; a failed row is logged under
' SiteReportCategory and the loop continues.
Imports System.Xml
Imports System.Data.SqlClient
Imports VI = Pelvera.Office.Application
Imports Microsoft.SharePoint
Partial Public Class SiteUsageReporter

    ''' <summary>
    ''' Writes the site visited audit info into DB.
    ''' </summary>
    ''' <param name="objWeb">The OBJ web.</param>
    ''' <param name="spAudits">The SP audits.</param>
    Public Sub WriteSiteVisitedAuditInfoIntoDB(ByVal objWeb As SPWeb, ByVal spAudits As SPAuditEntryCollection)

        Dim strPerformedBy As String
        Dim objWebUsers As SPUserCollection = Nothing
        ' SiteUsers is read once and shared by every entry's Performed By lookup; if reading it
        ' fails the error is only logged, and objWebUsers stays Nothing when it is passed to
        ' GetUserById.
        Try
            objWebUsers = objWeb.SiteUsers
        Catch Err As Exception
            VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB() - Get User Name", Err.Message & vbTab & If(objWeb Is Nothing, "", objWeb.Url))
        End Try

        Dim objAudit As SPAuditEntry
        Dim bIsStartMsgDisplayed As Boolean
        Dim dataRow As DataRow
        ' This outer Try catches failures outside the per-entry block, such as enumerating
        ' spAudits; entries not yet reached are then skipped.
        Try
            ' With a Nothing web the loop is skipped and no row is written.
            If Not objWeb Is Nothing Then
                For Each objAudit In spAudits
                    ' Reset for each entry, so the progress message is posted for every entry
                    ' rather than once per call.
                    bIsStartMsgDisplayed = False
                    ' Checked before each entry, so a cancel stops at an entry boundary; rows
                    ' already sent to the database stay there.
                    If NeedToCancelReportDataCollection2() Then
                        Exit Sub
                    End If
                    Try
                        ' The counter is shared with progress reporting and counts each entry
                        ' reached, even one whose row later fails.
                        Me._processedCount2 = (Me._processedCount2 + 1)
                        dataRow = Me._reportTable.NewRow

                        ' These column names must exist in _reportTable's schema; a missing one
                        ' makes the indexer throw and the entry falls to the Catch below.
                        dataRow("Web URL") = objWeb.Url
                        dataRow("Web Title") = objWeb.Title
                        dataRow("Page URL") = objAudit.DocLocation
                        Err.Clear()
                        ' Occurred comes from the audit log in UTC; converting it with the web's
                        ' regional time zone stores the time as the site shows it. Inside this Try
                        ' block a failure here jumps straight to the Catch, so the row is dropped.
                        dataRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAudit.Occurred)
                        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                        ' The entry's numeric UserId is passed as text to be looked up in the
                        ' web's site users.
                        strPerformedBy = CommonFunctions2.GetUserById(objWebUsers, CStr(objAudit.UserId))
                        dataRow("Performed By") = strPerformedBy
                        Err.Clear()
                        Me._reportTable.Rows.Add(dataRow)
                        dataRow = Nothing
                        ' Update sends only rows still in Added state, and rows from earlier
                        ' entries were accepted by the previous Update, so each entry costs one
                        ' insert.
                        Me._reportAdapter.Update(Me._reportTable)
                        If Not bIsStartMsgDisplayed Then
                            Me.UpdateProgressStatus2("Retrieving audit details for '" & objAudit.DocLocation & "' in '" & objWeb.Title & "'", 0)
                            bIsStartMsgDisplayed = True
                        End If
                    Catch Err As Exception
                        VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB() - Update Recordset", Err.Message + vbTab & objWeb.Url)
                        ' Rolls the table back to its last accepted state, so a row added but not
                        ' saved is removed and is not sent again by the next entry's Update.
                        Me._reportTable.RejectChanges()
                    End Try
                Next
                objWebUsers = Nothing
            End If
        Catch Err As Exception
            ' The web URL is logged with the message so the failure can be traced to a site.
            VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB()", Err.Message & vbTab & objWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the site deleted sites info into DB.
    ''' </summary>
    ''' <param name="objWeb">The OBJ web.</param>
    ''' <param name="spAudits">The SP audits.</param>
    Public Sub WriteSiteDeletedSitesAuditInfoIntoDB(ByVal objWeb As SPWeb, ByVal spAudits As SPAuditEntryCollection)
        ' Under On Error Resume Next a failing statement is skipped and execution moves on;
        ' clearing Err before a step and testing Err.Number after it is how each step's failure is
        ' detected and logged.
        On Error Resume Next
        Dim strPerformedBy As String
        Err.Clear()
        Dim objWebUsers As SPUserCollection
        Dim objSPAudit As SPAuditEntry
        ' If objWeb is Nothing this read fails and is skipped, and the Nothing check below then
        ' skips the loop.
        objWebUsers = objWeb.SiteUsers
        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteDeletedSitesAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        If Not objWeb Is Nothing Then
            Dim bIsStartMsgDisplayed As Boolean
            For Each objSPAudit In spAudits
                If NeedToCancelReportDataCollection2() Then
                    Exit Sub
                End If
                ' Counted before the item-type filter, so skipped entries still raise
                ' _processedCount2.
                Me._processedCount2 = (Me._processedCount2 + 1)
                bIsStartMsgDisplayed = False
                ' Only Site and Web entries become rows; an entry of item type List, for example,
                ' is counted and ignored.
                If objSPAudit.ItemType = SPAuditItemType.Site Or objSPAudit.ItemType = SPAuditItemType.Web Then
                    Dim dataRow As DataRow = Me._reportTable.NewRow

                    dataRow("Web URL") = objWeb.Url
                    dataRow("Web Title") = objWeb.Title
                    dataRow("Deleted Site") = objSPAudit.DocLocation
                    Err.Clear()
                    dataRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objSPAudit.Occurred)
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteDeletedSitesAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    strPerformedBy = CommonFunctions2.GetUserById(objWebUsers, CStr(objSPAudit.UserId))
                    dataRow("Performed By") = strPerformedBy
                    ' Clearing here limits the Err.Number checks below to failures of Add, Update
                    ' or the progress call.
                    Err.Clear()
                    Me._reportTable.Rows.Add(dataRow)
                    dataRow = Nothing
                    Me._reportAdapter.Update(Me._reportTable)
                    ' RejectChanges removes the row still in Added state, so the next entry's
                    ' Update does not send it again.
                    If Err.Number <> 0 Then Me._reportTable.RejectChanges()
                    If Not bIsStartMsgDisplayed Then
                        Me.UpdateProgressStatus2("Retrieving audit details for '" & objSPAudit.DocLocation & "' in '" & objWeb.Title & "'", 0)
                        bIsStartMsgDisplayed = True
                    End If
                    ' Err is not cleared after the progress call, so this also logs a failure of
                    ' UpdateProgressStatus2.
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteDeletedSitesAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the site deleted lists audit info into DB.
    ''' </summary>
    ''' <param name="objWeb">The OBJ web.</param>
    ''' <param name="spAudits">The SP audits.</param>
    Public Sub WriteSiteDeletedListsAuditInfoIntoDB(ByVal objWeb As SPWeb, ByVal spAudits As SPAuditEntryCollection)
        On Error Resume Next
        Dim strPerformedBy As String
        Err.Clear()
        Dim objWebUsers As SPUserCollection
        Dim objSPAudit As SPAuditEntry
        Dim dataRow As DataRow
        objWebUsers = objWeb.SiteUsers
        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteDeletedListsAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        If Not objWeb Is Nothing Then
            ' Set once before the loop, so the progress message is posted only for the first List
            ' entry in this call.
            Dim bIsStartMsgDisplayed As Boolean = False
            For Each objSPAudit In spAudits
                If NeedToCancelReportDataCollection2() Then
                    Exit Sub
                End If
                Me._processedCount2 = (Me._processedCount2 + 1)
                ' Only entries of item type List become rows; any other entry is counted and
                ' skipped.
                If objSPAudit.ItemType = SPAuditItemType.List Then
                    dataRow = Me._reportTable.NewRow

                    dataRow("Web URL") = objWeb.Url
                    dataRow("Web Title") = objWeb.Title
                    dataRow("Deleted List") = objSPAudit.DocLocation
                    Err.Clear()
                    dataRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objSPAudit.Occurred)
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteDeletedListsAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    strPerformedBy = CommonFunctions2.GetUserById(objWebUsers, CStr(objSPAudit.UserId))
                    dataRow("Performed By") = strPerformedBy
                    Err.Clear()
                    Me._reportTable.Rows.Add(dataRow)
                    dataRow = Nothing
                    Me._reportAdapter.Update(Me._reportTable)
                    ' The table is emptied after each Update, so it holds at most one row between
                    ' entries; this also runs when Update fails, so a failed row is discarded
                    ' without RejectChanges.
                    Me._reportTable.Rows.Clear()
                    If Not bIsStartMsgDisplayed Then
                        Me.UpdateProgressStatus2("Retrieving audit details for '" & objSPAudit.DocLocation & "' in '" & objWeb.Title & "'", 0)
                        bIsStartMsgDisplayed = True
                    End If
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteDeletedListsAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the site search audit info into DB.
    ''' </summary>
    ''' <param name="objWeb">The OBJ web.</param>
    ''' <param name="spAudits">The SP audits.</param>
    Public Sub WriteSiteSearchAuditInfoIntoDB(ByVal objWeb As SPWeb, ByVal spAudits As SPAuditEntryCollection)
        On Error Resume Next
        Dim strQuery As String
        Dim strSearchScope As String
        Dim strSplitQuery() As String = Nothing
        strQuery = ""
        strSearchScope = ""
        Err.Clear()
        Dim objWebUsers As SPUserCollection = objWeb.SiteUsers
        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSearchAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        ' Set once per call, so the search progress message appears only after the first row.
        Dim bIsStartMsgDisplayed As Boolean = False
        If Not objWeb Is Nothing Then
            For Each objAudit As SPAuditEntry In spAudits
                If NeedToCancelReportDataCollection2() Then
                    Exit Sub
                End If
                Me._processedCount2 = (Me._processedCount2 + 1)
                ' Entries without EventData are counted but produce no row.
                If objAudit.EventData IsNot Nothing Then
                    ' EventData is read as two semicolon-separated parts: for example
                    ' query="budget";constraint='docs' gives Query budget and Search Scope docs
                    ' once the prefixes and quotes are stripped.
                    strSplitQuery = Split(objAudit.EventData, ";")
                    If strSplitQuery IsNot Nothing Then
                        ' Replace removes every occurrence of the prefix and every double quote,
                        ' including any inside the search text itself.
                        strQuery = strSplitQuery(0).Replace("query=", "")
                        strQuery = strQuery.Replace("""", "")
                        ' If EventData holds no semicolon this index is out of range; Resume Next
                        ' skips the statement and the scope stays empty.
                        strSearchScope = strSplitQuery(1).Replace("constraint=", "")
                        strSearchScope = strSearchScope.Replace("'", "")
                    End If
                    Dim dataRow As DataRow = Me._reportTable.NewRow

                    dataRow("Web URL") = objWeb.Url
                    dataRow("Web Title") = objWeb.Title
                    dataRow("Query") = strQuery
                    dataRow("Search Scope") = strSearchScope
                    Err.Clear()
                    dataRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAudit.Occurred)
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSearchAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    Dim strPerformedBy As String = CommonFunctions2.GetUserById(objWebUsers, CStr(objAudit.UserId))
                    dataRow("Performed By") = strPerformedBy
                    Err.Clear()
                    Me._reportTable.Rows.Add(dataRow)
                    dataRow = Nothing
                    Me._reportAdapter.Update(Me._reportTable)
                    ' A failed Add or Update leaves the row in Added state; RejectChanges removes
                    ' it so later Updates do not resend it.
                    If Err.Number <> 0 Then Me._reportTable.RejectChanges()
                    If Not bIsStartMsgDisplayed Then
                        Me.UpdateProgressStatus2("Retrieving search audit details in '" & objWeb.Title & "'", 0)
                        bIsStartMsgDisplayed = True
                    End If
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSearchAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    'clear Array
                    strSplitQuery = Nothing
                    ' Reset so that a parse failure on a later entry leaves its columns empty
                    ' instead of repeating this entry's values.
                    strQuery = ""
                    strSearchScope = ""
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the site group created and deleted audit info into DB.
    ''' </summary>
    ''' <param name="objWeb">The OBJ web.</param>
    ''' <param name="spAudits">The SP audits.</param>
    Public Sub WriteSiteGroupCreatedAndDeletedAuditInfoIntoDB(ByVal objWeb As SPWeb, ByVal spAudits As SPAuditEntryCollection)
        On Error Resume Next
        Dim strPerformedBy As String
        ' One XmlDocument is reused for every entry; setting its resolver to Nothing keeps loading
        ' from fetching external DTDs or entities.
        Dim objXMLDOC As New XmlDocument
        objXMLDOC.XmlResolver = Nothing
        Err.Clear()
        Dim objWebUsers As SPUserCollection = objWeb.SiteUsers
        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupCreatedandDeletedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        If Not objWeb Is Nothing Then
            For Each objAudit As SPAuditEntry In spAudits
                If NeedToCancelReportDataCollection2() Then
                    Exit Sub
                End If
                Me._processedCount2 = (Me._processedCount2 + 1)
                ' Progress is posted for every entry as a percentage of _totalCount: 25 of 200
                ' gives 12.5, which CInt rounds to even, 12. If _totalCount is zero the quotient
                ' is infinite, CInt overflows and the whole call is skipped.
                UpdateProgressStatus2("Retrieving  audit details for site groups in '" & objWeb.Title & "'", CInt(((Me._processedCount2 / Me._totalCount) * 100)))

                If objAudit.EventData IsNot Nothing Then
                    Err.Clear()
                    ' The event data is wrapped in an outer element so the document has a single
                    ' root; ChildNodes(0) is that root, and Item(name) returns its first child
                    ' element with that name.
                    objXMLDOC.LoadXml("<xml>" & objAudit.EventData & "</xml>")
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupCreatedandDeletedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    Dim dataRow As DataRow = Me._reportTable.NewRow
                    dataRow("Web URL") = objWeb.Url
                    dataRow("Web Title") = objWeb.Title
                    If objXMLDOC IsNot Nothing Then
                        ' The report name chooses the field: Audit Group Created stores the title
                        ' element as Group Name, and any other report stores the groupid element
                        ' as Group ID. A missing element makes InnerText fail, the statement is
                        ' skipped and the column stays unset.
                        If Me._reportName = "Audit Group Created" Then
                            dataRow("Group Name") = objXMLDOC.ChildNodes(0).Item("title").InnerText
                        Else
                            dataRow("Group ID") = objXMLDOC.ChildNodes(0).Item("groupid").InnerText
                        End If
                    End If
                    Err.Clear()
                    dataRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAudit.Occurred)
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupCreatedandDeletedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    strPerformedBy = CommonFunctions2.GetUserById(objWebUsers, CStr(objAudit.UserId))
                    dataRow("Performed By") = strPerformedBy
                    Err.Clear()
                    Me._reportTable.Rows.Add(dataRow)
                    dataRow = Nothing
                    Me._reportAdapter.Update(Me._reportTable)
                    ' Err was cleared after the time lookup, so both checks here see only Add or
                    ' Update failures; the failed row is removed and then logged.
                    If Err.Number <> 0 Then Me._reportTable.RejectChanges()
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupCreatedandDeletedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the site group member added and deleted audit info into DB.
    ''' </summary>
    ''' <param name="objWeb">The OBJ web.</param>
    ''' <param name="spAudits">The SP audits.</param>
    Public Sub WriteSiteGroupMemberAddedAndDeletedAuditInfoIntoDB(ByVal objWeb As SPWeb, ByVal spAudits As SPAuditEntryCollection)
        On Error Resume Next
        Dim strGroupName As String
        Dim strPerformedBy As String
        Dim objSiteGroups As SPGroupCollection

        Dim strUserName As String
        Dim objXMLDOC As New XmlDocument
        objXMLDOC.XmlResolver = Nothing
        Err.Clear()
        Dim objWebUsers As SPUserCollection = objWeb.SiteUsers
        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberAddedandDeletedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Err.Clear()
        ' Site groups are read once before the loop for GetGroupById, just as the site users are
        ' read for GetUserById.
        objSiteGroups = objWeb.SiteGroups
        If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberAddedandDeletedAuditInfoIntoDB() - Get Group Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        If Not objWeb Is Nothing Then
            For Each objAudit As SPAuditEntry In spAudits
                If NeedToCancelReportDataCollection2() Then
                    Exit Sub
                End If
                Me._processedCount2 = (Me._processedCount2 + 1)
                ' Progress uses the same percentage formula, with the same overflow when
                ' _totalCount is zero, as the group created and deleted method.
                UpdateProgressStatus2("Retrieving audit details for group members in '" & objWeb.Title & "'", CInt(((Me._processedCount2 / Me._totalCount) * 100)))
                If objAudit.EventData IsNot Nothing Then
                    Err.Clear()
                    ' The same reused document is reloaded for each entry, wrapped in a single
                    ' root so the user and groupid elements are children of ChildNodes(0).
                    objXMLDOC.LoadXml("<xml>" & objAudit.EventData & "</xml>")
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberAddedandDeletedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    Dim dataRow As DataRow = Me._reportTable.NewRow
                    dataRow("Web URL") = objWeb.Url
                    dataRow("Web Title") = objWeb.Title
                    strUserName = ""
                    strGroupName = ""
                    If objXMLDOC IsNot Nothing Then

                        ' The user element's id is looked up in the site users for User Name;
                        ' Performed By below is looked up separately from the entry's own UserId.
                        strUserName = CommonFunctions2.GetUserById(objWebUsers, objXMLDOC.ChildNodes(0).Item("user").InnerText)
                        dataRow("User Name") = strUserName

                        ' If the user or groupid element is missing, that lookup is skipped and
                        ' its column is left empty. The row is still written.
                        strGroupName = CommonFunctions2.GetGroupById(objSiteGroups, objXMLDOC.ChildNodes(0).Item("groupid").InnerText)
                        dataRow("Group Name") = strGroupName

                    End If
                    Err.Clear()
                    dataRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAudit.Occurred)
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberAddedandDeletedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    strPerformedBy = CommonFunctions2.GetUserById(objWebUsers, CStr(objAudit.UserId))
                    dataRow("Performed By") = strPerformedBy
                    Err.Clear()
                    Me._reportTable.Rows.Add(dataRow)
                    dataRow = Nothing
                    Me._reportAdapter.Update(Me._reportTable)
                    ' A failed Add or Update leaves the row in Added state, so RejectChanges
                    ' removes it before the error is logged and the next entry is read.
                    If Err.Number <> 0 Then Me._reportTable.RejectChanges()
                    If Err.Number <> 0 Then VI.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberAddedandDeletedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If
            Next
        End If
    End Sub
End Class
