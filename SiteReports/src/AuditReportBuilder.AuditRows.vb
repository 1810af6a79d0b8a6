' Collects SharePoint audit entries of one event type for one list within the configured report
' period and writes one row per kept entry into the shared report table. BuildAuditRows first
' fixes the date window, storing it in Common for every period except "Last N Days". It then
' queries the list's audit log and fills columns chosen by _reportLabel. Helper tables from
' CollectAuditRows and CollectAuditRowsWithUrl supply item names by matching occurrence time or
' item GUID. Errors are trapped with On Error Resume Next and logged per stage, so a failing step
' leaves columns blank instead of stopping the run.
Imports Microsoft.SharePoint
Imports System.Xml
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Appends rows to _reportTable for the audit entries of eventType recorded on oSPList, pushing
    ''' each row through _reportAdapter as soon as it is built. A Nothing web or list ends the call
    ''' before anything is logged or written.
    ''' </summary>
    Public Sub BuildAuditRows(ByVal oSPWeb As SPWeb, ByVal oSPList As SPList, ByVal eventType As SPAuditEventType)
        ' With Resume Next, a failing statement is skipped and the next one runs, so each stage
        ' clears Err first and checks Err.Number afterwards; the log then names the stage where
        ' the error happened.
        On Error Resume Next
        Dim oSPAuditEntryCollection As SPAuditEntryCollection = Nothing
        Dim oSPAuditEntry As SPAuditEntry = Nothing
        Dim oSPAudit As SPAudit = Nothing
        Dim oSPAuditQuery As SPAuditQuery = Nothing
        Dim count As Integer
        Dim EndDate As DateTime
        Dim ShowUserName As Boolean
        Dim StartDate As DateTime
        Dim xmlDoc As New XmlDocument()
        Dim eUsers As SPUserCollection = Nothing
        ' ShowUserName is handed to LoadAdUserDetails, and the user-detail columns are filled only
        ' while it is False.
        ShowUserName = False
        count = 0
        Dim matched As Boolean
        Dim SPListItemCollection As SPListItemCollection
        Dim oGUIDListItemName As Dictionary(Of Guid, String)

        Dim thisWeekFirstDay As Object
        Dim lastWeekFirstDay As Object
        Dim accessDT As DataTable
        Dim spListAuditDT As DataTable
        Dim documentLocation As String
        Dim isRedundantRow As Boolean
        Dim timeCompare As DateTime
        Dim newRow As DataRow
        Dim initialItem As String
        Dim CompanyName As String
        Dim Designation As String
        Dim UserName As String
        Dim DisplayName As String
        Dim objUser As SPUser
        Dim objItem As SPListItem
        Dim sourceItem As String
        Dim objSourceItem As SPListItem
        Dim guidData As Guid
        Dim objListItem As SPListItem
        Dim objFolder As SPFolder
        Dim aryDr() As DataRow
        Dim drow As DataRow
        Dim objItemChild As SPListItem
        Dim objSPWeb_Child As SPWeb
        Dim ID_Site As Guid
        Dim objSPsite_Child As SPSite
        Dim objSPWeb_Parent As SPWeb
        Dim ID_Web As Guid
        Dim objSPsite_Parent As SPSite
        Dim listItemVerDetailDr() As DataRow
        Dim mainXmlDoc As XmlDocument
        Dim titledName As String
        Dim tempGUID As Guid
        Dim isName As String
        Dim initialDocLink As String
        Dim objListItemVerDetailDr As DataRow
        Dim isRedundantItem As Boolean
        Dim docCount As Integer
        Dim objItem2 As SPListItem
        Dim resultDr() As DataRow
        Dim objresultDr As DataRow
        Dim UserIDPrm As Integer

        If oSPWeb Is Nothing Then Exit Sub
        If oSPList Is Nothing Then Exit Sub
        ' Clearing here keeps errors from the earlier guards or declarations out of the "Get
        ' Users" log entry.
        Err.Clear()
        ' Getting web users
        eUsers = oSPWeb.SiteUsers
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Users", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
        End If
        Err.Clear()
        ' creating date ranges
        If _reportPeriod = "Last N Days" Then
            If String.IsNullOrEmpty(_marqueeText) Then
                ' The shared day count replaces the field only when no marquee text is set and
                ' Common reports that the range changed.
                If Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
            End If
            StartDate = Now.AddDays(-_reportDays)

            EndDate = Now()
        Else
            ' "Today" and "Yesterday" each span one calendar day, from midnight to 23:59:59,
            ' because adding a day and then subtracting one second stops just before the next
            ' midnight.
            If _reportPeriod = "Today" Then
                Common.ReportStartDate = DateTime.Now.Date
                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
            ElseIf _reportPeriod = "Yesterday" Then
                Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
            ElseIf _reportPeriod = "This Week" Then
                ' Steps back one day at a time from today's midnight until the weekday equals the
                ' current culture's first day of the week. With Sunday first and today a
                ' Wednesday, the loop runs three times. On the first day itself it does not run,
                ' and the window then ends at the current moment.
                Common.ReportStartDate = Now.Date
                thisWeekFirstDay = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While Common.ReportStartDate.DayOfWeek <> thisWeekFirstDay
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                End While
                Common.ReportEndDate = DateTime.Now
            ElseIf _reportPeriod = "Last Week" Then
                ' Finds this week's first day as in "This Week", then moves seven days back. With
                ' Sunday first, the window runs from last week's Sunday 00:00 to Saturday
                ' 23:59:59.
                Common.ReportStartDate = Now.Date
                lastWeekFirstDay = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                While Common.ReportStartDate.DayOfWeek <> lastWeekFirstDay
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                End While
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
            ElseIf _reportPeriod = "Custom" Then
                ' Custom dates are used exactly as supplied, with no check that the start comes
                ' before the end.
                Common.ReportStartDate = _customStartDate
                Common.ReportEndDate = _customEndDate
            End If
            ' When _reportPeriod matches none of the names above, the dates already held in Common
            ' are used unchanged.
            StartDate = Common.ReportStartDate
            EndDate = Common.ReportEndDate
        End If
        If Err.Number <> 0 Then
            ' The day count is added to the message so a failed window calculation can be traced
            ' to its input.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
        End If
        ' Setting the list On Audit
        Err.Clear()
        ' Updates the list's audit settings before reading Audit, so the query below uses the
        ' list's audit object as it stands after the update.
        oSPList.Audit.Update()
        oSPAudit = oSPList.Audit
        SPListItemCollection = oSPList.Items()
        oGUIDListItemName = New Dictionary(Of Guid, String)
        matched = False
        ' retrieving audit information from the list
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
        Else
            ' The query is bound to the web's site collection and then narrowed below to this
            ' list, this event type and the computed window.
            oSPAuditQuery = New SPAuditQuery(oSPWeb.Site)
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
            Else
                If Not oSPAuditQuery Is Nothing Then
                    CommonFunctions.GetAuditAvailableData(oSPWeb)
                    oSPAuditQuery.AddEventRestriction(eventType)
                    oSPAuditQuery.RestrictToList(oSPList)
                    ' The window bounds come straight from StartDate and EndDate, so the period
                    ' rules above decide which entries GetEntries returns.
                    oSPAuditQuery.SetRangeStart(StartDate)
                    oSPAuditQuery.SetRangeEnd(EndDate)
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                    Else
                        If Not oSPAudit Is Nothing Then
                            ' GetEntries runs only when every filter was applied without error, so
                            ' a failed restriction never yields an unfiltered result.
                            oSPAuditEntryCollection = oSPAudit.GetEntries(oSPAuditQuery)
                            If Err.Number <> 0 Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                            Else
                                If Not oSPAuditEntryCollection Is Nothing Then
                                    If Not String.IsNullOrEmpty(_marqueeText) Then
                                        ' The marquee runner is called with False only when
                                        ' marquee text is set.
                                        MarqueeRunner.OnTaskRunnerMarquee(False)
                                    End If
                                    spListAuditDT = Nothing
                                    ' Helper tables are built once per call, not per entry.
                                    ' spListAuditDT, with ItemName, GUID and URL columns, is used
                                    ' only for "Audit Created Items". accessDT is built for every
                                    ' label except those tested on the next line.
                                    If _reportLabel = "Audit Created Items" Then
                                        spListAuditDT = CollectAuditRowsWithUrl(oSPWeb, oSPList)
                                    End If
                                    accessDT = Nothing
                                    If Not (_reportLabel = "Audit  Profile Changed") And Not (_reportLabel = "Audit Copied Items") And Not (_reportLabel = "Audit Renamed Items") And Not (_reportLabel = "Audit Created Items") Then
                                        accessDT = CollectAuditRows(oSPWeb, oSPList)
                                    End If
                                    For Each oSPAuditEntry In oSPAuditEntryCollection
                                        ' DocLocation comes without a leading slash, while the
                                        ' root folder's server-relative URL starts with one, so a
                                        ' slash is added before comparing. The trailing "/" on the
                                        ' root keeps a sibling list whose URL merely starts with
                                        ' the same text from matching.
                                        documentLocation = "/" & oSPAuditEntry.DocLocation
                                        If documentLocation.StartsWith(oSPList.RootFolder.ServerRelativeUrl & "/",
                                                                       StringComparison.InvariantCultureIgnoreCase) Then
                                            ' When ListReportReject returns True the loop ends,
                                            ' and rows already pushed to the adapter stay written.
                                            If ListReportReject() Then
                                                Exit For
                                            End If
                                            newRow = _reportTable.NewRow()
                                            count = count + 1
                                            ' For "Audit Created Items", only List-type entries
                                            ' get the web and list columns. Because a row is kept
                                            ' only when its first column is non-empty, which
                                            ' columns get filled here decides whether an entry
                                            ' survives.
                                            If _reportLabel = "Audit Created Items" Then
                                                If oSPAuditEntry.ItemType = SPAuditItemType.List Then
                                                    newRow("Web URL") = oSPWeb.Url
                                                    newRow("Web Title") = oSPWeb.Title
                                                    newRow("List Name") = oSPList.Title
                                                End If
                                            End If
                                            If _reportLabel <> "Audit Created Items" Then
                                                newRow("Web URL") = oSPWeb.Url
                                                newRow("Web Title") = oSPWeb.Title
                                                newRow("List Name") = oSPList.Title
                                            End If
                                            Err.Clear()
                                            If _reportLabel = "Audit Created Items" Then
                                                If oSPAuditEntry.ItemType = SPAuditItemType.List Then
                                                    ' Occurred is stored in UTC and is shown in the
                                                    ' web's regional time zone. The same conversion is
                                                    ' repeated below to build the lookup key.
                                                    newRow("Occurred") = oSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(oSPAuditEntry.Occurred)
                                                End If
                                            End If
                                            If _reportLabel <> "Audit Created Items" Then
                                                newRow("Occurred") = oSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(oSPAuditEntry.Occurred)
                                            End If

                                            If Err.Number <> 0 Then
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get Time", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                                            End If
                                            Err.Clear()
                                            If _reportLabel <> "Audit Created Items" Then
                                                ' The numeric UserId is passed as a string to
                                                ' GetUserByID2 together with the site users read
                                                ' above.
                                                newRow("Performed By") = CommonFunctions2.GetUserByID2(eUsers, CStr(oSPAuditEntry.UserId))
                                            End If
                                            If _reportLabel = "Audit Created Items" And oSPAuditEntry.ItemType = SPAuditItemType.List Then
                                                newRow("Performed By") = CommonFunctions2.GetUserByID2(eUsers, CStr(oSPAuditEntry.UserId))
                                            End If
                                            ' user fields
                                            If _reportLabel = "Audit Visited Items" And Not ShowUserName Then
                                                UserName = ""
                                                DisplayName = ""
                                                Designation = ""
                                                CompanyName = ""

                                                UserIDPrm = oSPAuditEntry.UserId
                                                ' Entries whose UserId is -1 skip the user lookup.
                                                If UserIDPrm.ToString() <> "-1" Then
                                                    ' objUser is reset first because, if GetByID throws,
                                                    ' Resume Next skips the assignment, and the previous
                                                    ' entry's user would otherwise stay in the variable.
                                                    objUser = Nothing
                                                    objUser = eUsers.GetByID(oSPAuditEntry.UserId)
                                                    ' System Account entries keep the empty detail
                                                    ' values.
                                                    If Not objUser Is Nothing AndAlso Not objUser.Name = "System Account" Then
                                                        LoadAdUserDetails(objUser, UserName, DisplayName, Designation, CompanyName, ShowUserName)
                                                    End If
                                                End If
                                                newRow("Display Name") = DisplayName
                                                newRow("Full Name") = UserName
                                                newRow("Designation") = Designation
                                                newRow("Company Name") = CompanyName
                                            End If
                                            If Err.Number <> 0 Then
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Get User using UserID", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                                            End If

                                            If _reportLabel = "Audit Copied Items" Or _reportLabel = "Audit Renamed Items" Or _reportLabel = "Audit Profile Changed" Then
                                                Err.Clear()
                                                ' EventData is wrapped in an <xml> element so that a
                                                ' payload with several top-level elements still
                                                ' forms a single root. ChildNodes(0) below is this
                                                ' wrapper.
                                                xmlDoc.LoadXml("<xml>" & oSPAuditEntry.EventData & "</xml>")
                                                If Err.Number <> 0 Then
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                                                End If
                                                If _reportLabel = "Audit Copied Items" Then
                                                    ' For copies, the audited location is the source,
                                                    ' and the whole text of the event data is used as
                                                    ' the destination URL.
                                                    newRow("Source URL") = oSPAuditEntry.DocLocation
                                                    ' Reset before each GetListItem call for the same
                                                    ' reason as objUser: a throwing lookup would
                                                    ' otherwise leave the previous entry's item in
                                                    ' place.
                                                    objSourceItem = Nothing
                                                    objSourceItem = oSPWeb.GetListItem(oSPAuditEntry.DocLocation)
                                                    If Not objSourceItem Is Nothing Then
                                                        If Not objSourceItem.Name Is Nothing Then
                                                            newRow("Source Item Name") = objSourceItem.Name
                                                        End If
                                                    End If

                                                    If Not xmlDoc Is Nothing Then
                                                        newRow("Destination URL") = xmlDoc.InnerText
                                                        sourceItem = ""
                                                        objItem = Nothing
                                                        objItem = oSPWeb.GetListItem(xmlDoc.InnerText)
                                                        sourceItem = objItem.Name
                                                        newRow("Destination Item Name") = sourceItem
                                                    End If
                                                ElseIf _reportLabel = "Audit Renamed Items" Then
                                                    newRow("Old Name") = oSPAuditEntry.DocLocation
                                                    If Not xmlDoc Is Nothing Then
                                                        ' The new name is read from the RelatedItem/NewName
                                                        ' path inside the event data.
                                                        newRow("New Name") = xmlDoc.ChildNodes(0).Item("RelatedItem").Item("NewName").InnerText
                                                    End If
                                                ElseIf _reportLabel = "Audit Profile Changed" Then
                                                    If Not xmlDoc Is Nothing Then
                                                        ' The content type's Name and Group attributes are
                                                        ' read from the ContentType element of the event
                                                        ' data.
                                                        newRow("Content Type Name") = xmlDoc.ChildNodes(0).Item("ContentType").Attributes.GetNamedItem("Name").InnerText
                                                        newRow("Group Name") = xmlDoc.ChildNodes(0).Item("ContentType").Attributes.GetNamedItem("Group").InnerText
                                                    End If
                                                End If

                                            Else
                                                ' Labels outside the three XML-based ones get the
                                                ' item URL. For "Audit Created Items", only
                                                ' List-type entries get it.
                                                If _reportLabel <> "Audit Created Items" Then
                                                    newRow("Item URL") = oSPAuditEntry.DocLocation
                                                Else
                                                    If _reportLabel = "Audit Created Items" And oSPAuditEntry.ItemType = SPAuditItemType.List Then
                                                        newRow("Item URL") = oSPAuditEntry.DocLocation

                                                    End If

                                                End If
                                            End If
                                            'items fields
                                            initialItem = ""
                                            ' timeCompare is the local occurrence time and serves
                                            ' as the key into the helper tables. A match needs
                                            ' their Occurred column to hold the same local value
                                            ' at the same precision.
                                            timeCompare = oSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(oSPAuditEntry.Occurred)
                                            If Not _reportLabel = "Audit Profile Changed" And Not _reportLabel = "Audit Copied Items" And Not _reportLabel = "Audit Renamed Items" Then
                                                guidData = oSPAuditEntry.ItemId
                                                ' "Audit Deleted Items" and "Audit Created Items"
                                                ' skip the per-type lookup. Deleted items take the
                                                ' final Else, and created items take the ElseIf
                                                ' branch.
                                                If Not _reportLabel = "Audit Deleted Items" And Not _reportLabel = "Audit Created Items" Then
                                                    Select Case oSPAuditEntry.ItemType
                                                        Case SPAuditItemType.Document
                                                            newRow("Item Type") = "Document"
                                                            ' The item is looked up by its unique ID and used
                                                            ' only if the returned UniqueId matches the audited
                                                            ' ID. In any other case the name becomes "NA", which
                                                            ' sends it to the GUID lookup further down.
                                                            objListItem = oSPList.GetItemByUniqueId(guidData)
                                                            If Not objListItem Is Nothing Then
                                                                If guidData.ToString() = objListItem.UniqueId.ToString() Then
                                                                    newRow("Item Name") = objListItem.Name
                                                                    initialItem = objListItem.Name
                                                                Else
                                                                    newRow("Item Name") = "NA"
                                                                    initialItem = "NA"
                                                                End If
                                                            Else
                                                                newRow("Item Name") = "NA"
                                                                initialItem = "NA"
                                                            End If
                                                        Case SPAuditItemType.Folder
                                                            newRow("Item Type") = "Folder"
                                                            ' Folders are resolved through the web by GUID and
                                                            ' checked against the audited ID in the same way as
                                                            ' documents.
                                                            objFolder = oSPWeb.GetFolder(guidData)

                                                            If Not objFolder Is Nothing Then
                                                                If objFolder.UniqueId.ToString() = guidData.ToString() Then
                                                                    newRow("Item Name") = objFolder.Name
                                                                    initialItem = objFolder.Name
                                                                Else
                                                                    newRow("Item Name") = "NA"
                                                                    initialItem = "NA"
                                                                End If
                                                            Else
                                                                newRow("Item Name") = "NA"
                                                                initialItem = "NA"
                                                            End If
                                                        Case SPAuditItemType.List
                                                            newRow("Item Type") = "List"
                                                            ' List entries take the item name from the first
                                                            ' accessDT row with the same occurrence time.
                                                            ' Without a match, or with an empty name, they fall
                                                            ' back to the list title.
                                                            aryDr = accessDT.Select("Occurred='" & timeCompare.ToString() & "'")
                                                            If Not aryDr Is Nothing And aryDr.Length > 0 Then
                                                                drow = aryDr(0)
                                                                newRow("Item Name") = drow("ItemName")
                                                                initialItem = drow("ItemName")
                                                            End If
                                                            If initialItem = "" Then
                                                                newRow("Item Name") = oSPList.Title
                                                                initialItem = oSPList.Title
                                                            End If
                                                        Case SPAuditItemType.ListItem
                                                            newRow("Item Type") = "ListItem"
                                                            objItemChild = oSPList.GetItemByUniqueId(guidData)
                                                            If Not objItemChild Is Nothing Then

                                                                If guidData.ToString() = objItemChild.UniqueId.ToString() Then

                                                                    newRow("Item Name") = objItemChild.Name
                                                                    initialItem = objItemChild.Name

                                                                Else
                                                                    newRow("Item Name") = "NA"
                                                                    initialItem = "NA"

                                                                End If
                                                            Else
                                                                newRow("Item Name") = "NA"
                                                                initialItem = "NA"
                                                            End If
                                                        Case SPAuditItemType.Site

                                                            newRow("Item Type") = "Site"
                                                            newRow("Item Name") = "siteCollection"

                                                            ' The placeholder name is replaced by the title of
                                                            ' the root web opened from the entry's SiteId. Both
                                                            ' objects are opened here, so they are disposed
                                                            ' right after use.
                                                            ID_Site = oSPAuditEntry.SiteId

                                                            objSPsite_Child = Nothing
                                                            objSPWeb_Child = Nothing
                                                            objSPsite_Child = New SPSite(ID_Site)
                                                            objSPWeb_Child = objSPsite_Child.OpenWeb()
                                                            newRow("Item Name") = objSPWeb_Child.Title
                                                            If Not objSPWeb_Child Is Nothing Then objSPWeb_Child.Dispose()
                                                            If Not objSPsite_Child Is Nothing Then objSPsite_Child.Dispose()

                                                        Case SPAuditItemType.Web
                                                            newRow("Item Type") = "Web"
                                                            newRow("Item Name") = "WebSite"

                                                            ' Web entries also open a site from the entry's
                                                            ' SiteId, so the name shown is that site
                                                            ' collection's root web title.
                                                            ID_Web = oSPAuditEntry.SiteId

                                                            objSPsite_Parent = Nothing
                                                            objSPWeb_Parent = Nothing
                                                            objSPsite_Parent = New SPSite(ID_Web)
                                                            objSPWeb_Parent = objSPsite_Parent.OpenWeb()
                                                            newRow("Item Name") = objSPWeb_Parent.Title
                                                            If Not objSPWeb_Parent Is Nothing Then objSPWeb_Parent.Dispose()
                                                            If Not objSPsite_Parent Is Nothing Then objSPsite_Parent.Dispose()
                                                    End Select
                                                ElseIf _reportLabel = "Audit Created Items" Then
                                                    If oSPAuditEntry.ItemType = SPAuditItemType.List Then
                                                        newRow("Item Type") = "List"
                                                        ' A new document is created for each entry here, so
                                                        ' a failed parse cannot carry the previous entry's
                                                        ' content forward.
                                                        mainXmlDoc = New XmlDocument()
                                                        mainXmlDoc.LoadXml("<xml>" & oSPAuditEntry.EventData & "</xml>")
                                                        If Err.Number <> 0 Then
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Load XML Document" & "-CurrentVersionUpdate", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                                                        End If
                                                        If Not mainXmlDoc Is Nothing Then
                                                            titledName = mainXmlDoc.InnerText
                                                        End If
                                                        ' The first spListAuditDT row with the same local
                                                        ' occurrence time supplies the name, GUID and URL.
                                                        ' Entries without a match keep an empty item name,
                                                        ' which is filled from the list title further down.
                                                        listItemVerDetailDr = spListAuditDT.Select("Occurred='" & timeCompare.ToString() & "'")
                                                        If Not listItemVerDetailDr Is Nothing And listItemVerDetailDr.Length > 0 Then
                                                            objListItemVerDetailDr = listItemVerDetailDr(0)
                                                            isRedundantItem = False
                                                            isName = objListItemVerDetailDr("ItemName")
                                                            initialDocLink = objListItemVerDetailDr("ItemName")
                                                            initialItem = objListItemVerDetailDr("ItemName")
                                                            tempGUID = CType(objListItemVerDetailDr("GUID"), Guid)
                                                            Err.Clear()
                                                            ' A name containing "_.000" is treated as
                                                            ' "<id>_..."; the digits before the first underscore
                                                            ' are parsed as an item ID. For example, "12_.000"
                                                            ' looks up item 12 and uses its name. If the parse
                                                            ' or the lookup fails, the original name is kept.
                                                            If isName.Contains("_.000") Then
                                                                docCount = Integer.Parse(isName.Substring(0, isName.IndexOf("_")))
                                                                objItem2 = oSPList.GetItemById(docCount)
                                                                If Err.Number <> 0 Then
                                                                    isName = initialDocLink
                                                                ElseIf Err.Number = 0 Then
                                                                    If Not objItem2 Is Nothing Then
                                                                        isName = objItem2.Name
                                                                    End If
                                                                End If
                                                            End If
                                                            Err.Clear()
                                                            ' A blank or single-space name falls back to the
                                                            ' stored name, and if that is empty too, to the list
                                                            ' title.
                                                            If isName = "" Or isName = " " Then
                                                                isName = initialDocLink

                                                            End If
                                                            newRow("Item Name") = isName
                                                            initialItem = newRow("Item Name")

                                                            If initialItem = "" Then
                                                                newRow("Item Name") = oSPList.Title
                                                                initialItem = oSPList.Title
                                                            End If
                                                            ' The URL comes from the helper row rather than the
                                                            ' audit entry.
                                                            newRow("Item URL") = objListItemVerDetailDr("URL")
                                                        End If

                                                    End If
                                                Else
                                                    ' Deleted entries record the enum name as the item
                                                    ' type and are marked "NA", so their name always
                                                    ' comes from the GUID lookup below.
                                                    initialItem = "NA"
                                                    newRow("Item Type") = [Enum].GetName(GetType(SPAuditItemType), oSPAuditEntry.ItemType)
                                                End If

                                            End If


                                            If initialItem = "NA" Then
                                                ' Items that could not be resolved take their name
                                                ' from the first accessDT row whose GUID matches the
                                                ' audited item ID. Without a match, "NA" stays in
                                                ' place.
                                                resultDr = accessDT.Select("GUID='" & oSPAuditEntry.ItemId.ToString() & "'")
                                                If Not resultDr Is Nothing And resultDr.Length > 0 Then
                                                    objresultDr = resultDr(0)
                                                    newRow("Item Name") = objresultDr("ItemName")
                                                    initialItem = objresultDr("ItemName")
                                                End If
                                            End If

                                            Err.Clear()

                                            If _reportLabel = "Audit Created Items" Then
                                                If oSPAuditEntry.ItemType = SPAuditItemType.List Then
                                                    ' Applies the list-title fallback to created-list
                                                    ' entries whose name is still empty.
                                                    If newRow("Item Name").ToString() = "" Then
                                                        newRow("Item Name") = oSPList.Title
                                                    End If

                                                End If

                                            End If

                                            isRedundantRow = False


                                            ' Only rows with a non-empty first column are kept.
                                            ' Each kept row is added, sent through _reportAdapter
                                            ' and cleared straight away, so _reportTable never
                                            ' holds more than one row between updates.
                                            If newRow(0).ToString() <> "" Then
                                                If Not newRow Is Nothing Then
                                                    _reportTable.Rows.Add(newRow)

                                                End If
                                                If Not newRow Is Nothing Then
                                                    newRow = Nothing

                                                End If
                                                If Not _reportTable Is Nothing Then
                                                    _reportAdapter.Update(_reportTable)
                                                    _reportTable.Rows.Clear()

                                                End If
                                                ' The status message is shown only once per call,
                                                ' for the first kept row.
                                                If Not matched Then
                                                    ShowStatus("Retrieving audit details for '" & oSPAuditEntry.DocLocation & "' in '" & oSPList.Title & "'", 0)
                                                    matched = True

                                                End If
                                            End If

                                            ' This check covers the add, the adapter update and
                                            ' the status message for the current entry.
                                            If Err.Number <> 0 Then
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                                            End If

                                        End If

                                    Next
                                    ' Drops the reference to the helper table once every entry has
                                    ' been handled.
                                    accessDT = Nothing
                                Else
                                    ' Logs that the query returned no entry collection, with
                                    ' whatever error state is current.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Entries is nothing", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                                End If
                            End If
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                        End If

                    End If

                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", System.Reflection.MethodBase.GetCurrentMethod().Name & " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & oSPWeb.Url)
                End If

            End If

        End If
        ' oSPList is passed ByVal, so this clears only the local copy; the caller's reference is
        ' unaffected.
        If Not oSPList Is Nothing Then
            oSPList = Nothing
        End If

    End Sub


End Class
