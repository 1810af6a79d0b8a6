' Builds the rows of an audit report for one SharePoint list and saves them through a data
' adapter. A date window is worked out from the chosen range, partly through shared values on
' Common. An SPAuditQuery limited to one event type, the list and that window then fetches the
' audit entries. Each entry under the list's root folder becomes a row whose action, names, user,
' local time and URL depend on the report type string, and names that SharePoint cannot supply are
' looked up in helper tables built beforehand. Errors never stop the method: On Error Resume Next
' lets each stage run on, and Err.Number is checked, logged and cleared between stages.
Imports System.Xml
Imports System.Data.SqlClient

Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Imports Microsoft.SharePoint


Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region " Private Variables "

    ''' <summary>
    ''' Names the date range chosen for the report; BuildAuditReport compares it to Last N Days,
    ''' Today, Yesterday, This Week, Last Week and Custom.
    ''' </summary>
    Private _DateRange As String

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Appends one saved row per matching audit entry of the given event type. myXMLType picks the
    ''' labelling: Audit Created Items and Audit Deleted Items are treated specially, and any other
    ''' value is labelled Updated.
    ''' </summary>
    Public Sub BuildAuditReport(ByVal objWeb As SPWeb, ByVal objList As SPList, ByVal auditType As Microsoft.SharePoint.SPAuditEventType, ByVal myXMLType As String)

        ' With this in effect a failing call sets Err and execution continues at the next
        ' statement. The Err.Clear before each stage makes the following Err.Number check report
        ' only that stage's failure.
        On Error Resume Next
        Dim listSPAudit As SPAudit = Nothing
        Dim listSPAuditEntries As SPAuditEntryCollection = Nothing
        Dim objAuditEty As SPAuditEntry = Nothing
        Dim objQuery As SPAuditQuery = Nothing

        Dim rowUrlList As String
        Dim dtstarttemp As Date
        Dim dtendtemp As Date

        Dim perGetAuditRecords As Boolean = False
        Dim spTempUsers As SPUserCollection = Nothing

        Dim intDays As Integer

        Dim doc As New XmlDocument

        spTempUsers = Nothing

        intDays = 0
        perGetAuditRecords = False

        Dim UserWithThreeDigitString As Object
        Dim UserWithTokendDigitString As Object


        ' Both SharePoint objects are needed for the user lookup and the query; without either the
        ' method returns having written nothing.
        If objWeb Is Nothing Then
            Exit Sub
        End If
        If objList Is Nothing Then
            Exit Sub

        End If

        Err.Clear()

        ' Site users are fetched once here and reused for every entry's Performed By lookup. If
        ' this fails, spTempUsers stays Nothing and the failure is only logged.
        spTempUsers = objWeb.SiteUsers

        If Err.Number <> 0 Then

            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                     & " - Get Users", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        End If

        Err.Clear()

        ' For Last N Days the window ends now and starts _reportDays days earlier, e.g. 7 days at
        ' 10:00 on the 15th gives 10:00 on the 8th up to now. The shared Common.ReportDays
        ' replaces _reportDays only when no marquee text is set and Common reports that the day
        ' count changed.
        If _DateRange = "Last N Days" Then
            If String.IsNullOrEmpty(_marqueeText) Then
                If Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
            End If
            dtstarttemp = Now().AddDays(-_reportDays)
            dtendtemp = Now()

        Else

            ' Each named range writes the shared Common.ReportStartDate and ReportEndDate, which
            ' are then copied into the local window, so other code reading Common sees the same
            ' window. A value matching no case leaves Common's previous dates in use.
            Select Case _DateRange

                Case "Today"

                    Common.ReportStartDate = System.DateTime.Now.Date
                    ' Start plus one day minus one second makes the window end at 23:59:59 of the
                    ' same day.
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)


                Case "Yesterday"
                    Common.ReportStartDate = System.DateTime.Now.Date.AddDays(-1)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

                Case "This Week"

                    Common.ReportStartDate = Now().Date

                    ' The loop steps back one day at a time until it reaches the culture's first
                    ' day of the week. On a Wednesday with Sunday as the first day it steps back
                    ' three days, and on the first day itself it does not move. The window runs
                    ' from that midnight up to now.
                    UserWithThreeDigitString = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek

                    'Test for the scenario where the week could begin with Tuesday or another day.

                    While (Common.ReportStartDate.DayOfWeek <> UserWithThreeDigitString)

                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)

                    End While

                    Common.ReportEndDate = System.DateTime.Now

                Case "Last Week"
                    Common.ReportStartDate = Now().Date
                    UserWithTokendDigitString = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek

                    'Test for the scenario where the week could begin with Tuesday or another day.

                    While (Common.ReportStartDate.DayOfWeek <> UserWithTokendDigitString)

                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)

                    End While

                    ' After reaching the start of the current week, moving back seven days gives
                    ' the previous week's first day at midnight, and the end is seven days later
                    ' less one second. With Sunday first, a run on Wednesday covers the previous
                    ' Sunday 00:00 to Saturday 23:59:59.
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                    Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)

                Case "Custom"
                    ' The custom start and end are used as stored, without being trimmed to
                    ' midnight.
                    Common.ReportStartDate = _customStartDate
                    Common.ReportEndDate = _customEndDate

            End Select

            dtstarttemp = Common.ReportStartDate
            dtendtemp = Common.ReportEndDate

        End If

        ' Any failure while working out the window is logged with the day count, and the query
        ' below still runs with whatever dates were set.
        If Err.Number <> 0 Then

            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                  & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        End If

        Err.Clear()


        ' The audit stages nest: each runs only if the stage before it raised no error and
        ' returned an object, and each failure branch logs which stage stopped.
        listSPAudit = objList.Audit

        If Err.Number <> 0 Then

            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        Else

            objQuery = New SPAuditQuery(objWeb.Site)

            If Err.Number <> 0 Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                    & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

            ElseIf Not objQuery Is Nothing Then

                ' The restrictions narrow the query to the event type passed in, this list and the
                ' computed window, all before GetEntries runs.
                CommonFunctions.GetAuditAvailableData(objWeb)
                objQuery.AddEventRestriction(auditType)
                objQuery.RestrictToList(objList)
                objQuery.SetRangeStart(dtstarttemp)
                objQuery.SetRangeEnd(dtendtemp)

                If Err.Number <> 0 Then

                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                       & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                ElseIf Not listSPAudit Is Nothing Then

                    listSPAuditEntries = listSPAudit.GetEntries(objQuery)

                    If Err.Number <> 0 Then

                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                          & " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    ElseIf Not listSPAuditEntries Is Nothing Then

                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            MarqueeRunner.OnTaskRunnerMarquee(False)
                        End If

                        Dim dPath As DataTable = Nothing

                        ' Only one helper table is built per call: dPath for Created reports and
                        ' dPath1 for the rest. The code below reads dPath only in the Created
                        ' branch and dPath1 in the others, matching on the Occurred text or on
                        ' GUID.
                        If myXMLType = "Audit Created Items" Then
                            dPath = CollectAuditRowsWithUrl(objWeb, objList)
                        End If

                        Dim dPath1 As DataTable = Nothing

                        If Not myXMLType = "Audit Created Items" Then
                            dPath1 = CollectAuditRows(objWeb, objList)
                        End If

                        For Each objAuditEty In listSPAuditEntries

                            ' DocLocation is compared after a leading slash is added, so an entry
                            ' at sites/a/Docs/x.docx matches a root folder of /sites/a/Docs. The
                            ' trailing slash on the root stops a sibling such as /sites/a/Docs2
                            ' from matching, and letter case is ignored.
                            rowUrlList = "/" & objAuditEty.DocLocation
                            If rowUrlList.StartsWith(objList.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then

                                ' The stop request is checked once per matching entry, so rows
                                ' already saved stay in the table.
                                If IsReportingStopped() Then
                                    Exit For
                                End If

                                Dim myNewAuditRow As DataRow = _reportTable.NewRow()

                                ' The action label comes only from the report type: Created,
                                ' Deleted, or Updated for any other type string.
                                If myXMLType = "Audit Created Items" Then
                                    myNewAuditRow("Action") = "Created"
                                ElseIf myXMLType = "Audit Deleted Items" Then
                                    myNewAuditRow("Action") = "Deleted"
                                Else
                                    myNewAuditRow("Action") = "Updated"
                                End If

                                intDays += 1

                                ' For Created reports the web, list, time, user and URL columns
                                ' are filled only for entries whose item type is List; other
                                ' entries leave them empty.
                                If myXMLType = "Audit Created Items" Then

                                    If objAuditEty.ItemType = SPAuditItemType.List Then
                                        myNewAuditRow("Web URL") = objWeb.Url
                                        myNewAuditRow("Web Title") = objWeb.Title
                                        myNewAuditRow("List Name") = objList.Title

                                    End If
                                End If

                                If Not myXMLType = "Audit Created Items" Then
                                    myNewAuditRow("Web URL") = objWeb.Url
                                    myNewAuditRow("Web Title") = objWeb.Title
                                    myNewAuditRow("List Name") = objList.Title
                                End If
                                Err.Clear()

                                ' Occurred is stored after conversion from UTC into the web's
                                ' regional time zone. datreportTime below is computed the same way
                                ' and is the value the helper tables are matched against.
                                If myXMLType = "Audit Created Items" Then

                                    If objAuditEty.ItemType = SPAuditItemType.List Then
                                        myNewAuditRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEty.Occurred)
                                    End If
                                End If

                                If Not myXMLType = "Audit Created Items" Then
                                    myNewAuditRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEty.Occurred)
                                End If

                                If Err.Number <> 0 Then

                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                           & " - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                                End If

                                Err.Clear()
                                If Not myXMLType = "Audit Created Items" Then
                                    ' The user ID is passed as text to GetUserByID2, together with
                                    ' the site users fetched at the start.
                                    myNewAuditRow("Performed By") = CommonFunctions2.GetUserByID2(spTempUsers, CStr(objAuditEty.UserId))
                                End If
                                If myXMLType = "Audit Created Items" And objAuditEty.ItemType = SPAuditItemType.List Then
                                    myNewAuditRow("Performed By") = CommonFunctions2.GetUserByID2(spTempUsers, CStr(objAuditEty.UserId))
                                End If

                                If Err.Number <> 0 Then

                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                           & " - Get User using UserID", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                                End If

                                If Not myXMLType = "Audit Created Items" Then
                                    myNewAuditRow("Item URL") = objAuditEty.DocLocation
                                Else
                                    If myXMLType = "Audit Created Items" And objAuditEty.ItemType = SPAuditItemType.List Then
                                        myNewAuditRow("Item URL") = objAuditEty.DocLocation
                                    End If
                                End If

                                ' strNewItemName tracks the name chosen for the row. The value NA
                                ' marks that SharePoint could not supply one and triggers the GUID
                                ' lookup further down.
                                Dim strNewItemName As String = ""

                                Dim datreportTime As DateTime = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEty.Occurred)
                                Dim gid As Guid = objAuditEty.ItemId

                                ' Only reports other than Deleted and Created resolve names from
                                ' SharePoint, choosing the lookup by the entry's item type.
                                If Not myXMLType = "Audit Deleted Items" And Not myXMLType = "Audit Created Items" Then

                                    Select Case objAuditEty.ItemType

                                        Case SPAuditItemType.Document
                                            myNewAuditRow("Item Type") = "Document"
                                            ' The item found by the audit GUID is used only when
                                            ' its UniqueId text equals that GUID; a missing or
                                            ' different item gives NA.
                                            Dim myNewItem As SPListItem = objList.GetItemByUniqueId(gid)

                                            If Not myNewItem Is Nothing Then
                                                If gid.ToString = myNewItem.UniqueId.ToString Then
                                                    myNewAuditRow("Item Name") = myNewItem.Name
                                                    strNewItemName = myNewItem.Name
                                                Else
                                                    myNewAuditRow("Item Name") = "NA"
                                                    strNewItemName = "NA"
                                                End If
                                            Else
                                                myNewAuditRow("Item Name") = "NA"
                                                strNewItemName = "NA"
                                            End If

                                        Case SPAuditItemType.Folder
                                            myNewAuditRow("Item Type") = "Folder"
                                            ' Folders are resolved through the web by the same
                                            ' GUID, with the same equal-ID check and NA fallback.
                                            Dim folder As SPFolder = objWeb.GetFolder(gid)

                                            If Not folder Is Nothing Then

                                                If folder.UniqueId.ToString = gid.ToString Then
                                                    myNewAuditRow("Item Name") = folder.Name
                                                    strNewItemName = folder.Name
                                                Else
                                                    myNewAuditRow("Item Name") = "NA"
                                                    strNewItemName = "NA"
                                                End If
                                            Else
                                                myNewAuditRow("Item Name") = "NA"
                                                strNewItemName = "NA"
                                            End If

                                        Case SPAuditItemType.List
                                            myNewAuditRow("Item Type") = "List"

                                            ' List entries are named from dPath1 by matching
                                            ' Occurred against the local time's text in the
                                            ' current culture's format. The first match wins, and
                                            ' with no match the list's own title is used. This
                                            ' case never sets NA, so the GUID lookup below is
                                            ' skipped.
                                            Dim myListTitleItems() As DataRow = dPath1.Select("Occurred='" & datreportTime.ToString() & "'")
                                            If Not myListTitleItems Is Nothing And myListTitleItems.Length > 0 Then
                                                Dim dTempRow As DataRow = myListTitleItems(0)
                                                myNewAuditRow("Item Name") = dTempRow("ItemName")
                                                strNewItemName = CStr(dTempRow("ItemName"))
                                            End If
                                            If strNewItemName = "" Then
                                                myNewAuditRow("Item Name") = objList.Title

                                                strNewItemName = objList.Title

                                            End If

                                        Case SPAuditItemType.ListItem
                                            myNewAuditRow("Item Type") = "ListItem"
                                            Dim myNewItem As SPListItem = objList.GetItemByUniqueId(gid)

                                            If Not myNewItem Is Nothing Then

                                                If gid.ToString = myNewItem.UniqueId.ToString Then
                                                    myNewAuditRow("Item Name") = myNewItem.Name
                                                    strNewItemName = myNewItem.Name
                                                Else
                                                    myNewAuditRow("Item Name") = "NA"
                                                    strNewItemName = "NA"
                                                End If
                                            Else
                                                myNewAuditRow("Item Name") = "NA"
                                                strNewItemName = "NA"
                                            End If

                                        Case SPAuditItemType.Site
                                            myNewAuditRow("Item Type") = "Site"
                                            myNewAuditRow("Item Name") = "siteCollection"
                                            Dim id As Guid = objAuditEty.SiteId
                                            ' A new SPSite is opened from the entry's site ID, and
                                            ' the Title of the web returned by OpenWeb replaces
                                            ' the placeholder name. Both objects are disposed
                                            ' straight away. strNewItemName stays empty here, so
                                            ' no fallback lookup follows.
                                            Dim site As SPSite = New SPSite(id)
                                            Dim curWeb As SPWeb = site.OpenWeb()
                                            myNewAuditRow("Item Name") = curWeb.Title
                                            curWeb.Dispose()
                                            site.Dispose()

                                        Case SPAuditItemType.Web
                                            myNewAuditRow("Item Type") = "Web"
                                            myNewAuditRow("Item Name") = "WebSite"
                                            Dim id As Guid = objAuditEty.SiteId
                                            ' Web entries are named the same way as Site entries,
                                            ' also from the entry's site ID rather than a web ID.
                                            Dim site As SPSite = New SPSite(id)
                                            Dim curWeb As SPWeb = site.OpenWeb()
                                            myNewAuditRow("Item Name") = curWeb.Title
                                            curWeb.Dispose()
                                            site.Dispose()


                                    End Select

                                ElseIf myXMLType = "Audit Created Items" Then
                                    If objAuditEty.ItemType = SPAuditItemType.List Then
                                        myNewAuditRow("Item Type") = "List"
                                        Dim doc1 As New XmlDocument

                                        ' EventData is wrapped in an xml element so that data with
                                        ' several top-level elements still loads as one document.
                                        ' A load failure is logged and the row is still built.
                                        doc1.LoadXml("<xml>" & objAuditEty.EventData & "</xml>")
                                        If Err.Number <> 0 Then

                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                                   & " - Load XML Document-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                                        End If

                                        Dim strList_Guid As String
                                        If Not doc1 Is Nothing Then
                                            strList_Guid = doc1.InnerText

                                        End If

                                        ' The created list is matched in dPath by the local time's
                                        ' text, and the first matching row supplies the name and
                                        ' URL. Without a match nothing is named here, and the
                                        ' check further down fills in the list title.
                                        Dim myListTitleItems() As DataRow = dPath.Select("Occurred='" & datreportTime.ToString() & "'")

                                        If Not myListTitleItems Is Nothing And myListTitleItems.Length > 0 Then

                                            Dim dTempRowView As DataRow = myListTitleItems(0)

                                            Dim isExists As Boolean = False
                                            Dim listTitle1 As String = CType(dTempRowView("ItemName"), String)
                                            Dim listTitle2 As String = CType(dTempRowView("ItemName"), String)
                                            strNewItemName = (CType(dTempRowView("ItemName"), String))
                                            Dim tlistGuid As Guid = CType(dTempRowView("GUID"), Guid)

                                            Err.Clear()


                                            Dim listTitle As String = listTitle1
                                            Dim intListId As Integer
                                            Dim objListItem As SPListItem
                                            ' A name containing _.000 is read as an item ID taken
                                            ' from the digits before its first underscore, e.g.
                                            ' 12_.000 gives item 12, and that item's Name replaces
                                            ' it when the lookup succeeds. If parsing or
                                            ' GetItemById raises an error, the name from the table
                                            ' is kept.
                                            If listTitle.Contains("_.000") Then
                                                intListId = Integer.Parse(listTitle.Substring(0, listTitle.IndexOf("_")))
                                                objListItem = objList.GetItemById(intListId)
                                                If (Err.Number <> 0) Then

                                                    listTitle = listTitle2

                                                ElseIf Err.Number = 0 Then
                                                    If Not objListItem Is Nothing Then
                                                        listTitle = objListItem.Name
                                                    End If

                                                Else
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "Audit Created Items" & " - " & listTitle & " - " & gid.ToString, Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                                                End If
                                            End If
                                            Err.Clear()

                                            ' A blank or single-space name falls back to the table
                                            ' name, and a name still empty after that falls back
                                            ' to the list title.
                                            If listTitle = "" Or listTitle = " " Then
                                                listTitle = listTitle2
                                            End If

                                            myNewAuditRow("Item Name") = listTitle
                                            strNewItemName = CStr(myNewAuditRow("Item Name"))
                                            If strNewItemName = "" Then
                                                myNewAuditRow("Item Name") = objList.Title
                                                strNewItemName = objList.Title
                                            End If

                                            ' The URL comes from the helper row, replacing the
                                            ' audit DocLocation set earlier.
                                            myNewAuditRow("Item URL") = dTempRowView("URL")

                                        End If
                                    End If

                                Else

                                    ' Deleted entries are not looked up in SharePoint. NA sends
                                    ' the name to the GUID lookup below, and the type becomes the
                                    ' enum member's name, such as Document.
                                    strNewItemName = "NA"

                                    myNewAuditRow("Item Type") = System.Enum.GetName(GetType(SPAuditItemType), objAuditEty.ItemType)

                                End If

                                If strNewItemName = "NA" Then
                                    ' Any entry still marked NA is named from dPath1 by matching
                                    ' its GUID text. With no match the row keeps NA where it was
                                    ' set, or no name at all for Deleted entries.
                                    Dim myListItems() As DataRow = dPath1.Select("GUID='" & objAuditEty.ItemId.ToString() & "'")
                                    If Not myListItems Is Nothing And myListItems.Length > 0 Then
                                        Dim dTempRow As DataRow = myListItems(0)
                                        myNewAuditRow("Item Name") = dTempRow("ItemName")
                                        strNewItemName = CStr(dTempRow("ItemName"))
                                    End If

                                End If

                                Err.Clear()

                                ' A Created list entry that still has no name gets the list title.
                                If myXMLType = "Audit Created Items" And objAuditEty.ItemType = SPAuditItemType.List Then

                                    If (myNewAuditRow("Item Name").ToString = "") Then

                                        myNewAuditRow("Item Name") = objList.Title
                                    End If
                                End If

                                Dim blnSearchFlag As Boolean = False

                                ' A row is saved only when its first column holds text. Each row
                                ' is added, pushed through the adapter and cleared at once, so
                                ' between entries the table holds at most the current row.
                                If Not myNewAuditRow(0).ToString = "" Then

                                    If Not myNewAuditRow Is Nothing Then
                                        _reportTable.Rows.Add(myNewAuditRow)
                                    End If

                                    If Not myNewAuditRow Is Nothing Then
                                        myNewAuditRow = Nothing
                                    End If

                                    If Not _reportTable Is Nothing Then
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()

                                    End If
                                    ' The progress status is reported once per call, for the first
                                    ' saved row, guarded by the perGetAuditRecords flag.
                                    If perGetAuditRecords = False Then
                                        ReportStatus("Retrieving audit details for '" & objAuditEty.DocLocation & "' in '" & objList.Title & "'", 0)
                                        perGetAuditRecords = True
                                    End If
                                End If
                                ' A failure while adding or saving the row is logged, and the loop
                                ' goes on to the next entry.
                                If Err.Number <> 0 Then

                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                           & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                                End If

                            End If

                        Next

                        dPath1 = Nothing

                    Else
                        ' Reached when GetEntries raised no error but returned Nothing.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                                        & " - Audit Entries is nothing", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    End If

                Else
                    ' Reached when the query filters were set without error but the list's Audit
                    ' object was Nothing.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                                      & " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If

            Else
                ' Reached when the SPAuditQuery constructor raised no error but the query is
                ' Nothing.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name _
                                                    & " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

            End If

        End If

        If Not objList Is Nothing Then
            objList = Nothing
        End If

    End Sub


#End Region

End Class
