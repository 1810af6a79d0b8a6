' Builds the rows of an audit report for one SharePoint list. It picks a date window from the
' configured range option, asks the list's audit log for entries of one event type in that window,
' and keeps only entries located under the list's root folder. Each kept entry becomes a row in
' _reportTable, and _reportAdapter writes it to the database straight away. The report label
' decides which columns are filled. LoadUserDetails adds directory profile columns for the
' visited-items report. Errors never stop the run: each step clears Err, runs, and logs any
' failure under a step label.
Imports System.Data.SqlClient
Imports System.Xml


Imports Microsoft.SharePoint
Imports Common = Pelvera.PELMEDOR.Common
Imports Logging = Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
  Implements IPermissionReporter

#Region "Member Variables"
#End Region

#Region "GenerateAuditReport"
  ''' <summary>
  ''' Does nothing when web or list is Nothing. auditEventType is the only event restriction on the
  ''' query, so one call covers one event type for one list. Date-range fields, _reportLabel and the
  ''' table and adapter must be set before the call.
  ''' </summary>
  Public Sub GenerateAuditReport(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEventType As SPAuditEventType)
    ' Under Resume Next a failing statement is skipped and the next one runs. Every "Err.Clear,
    ' step, check Err.Number" block below relies on this to log a failure and carry on with
    ' whatever values the skipped statement left.
    On Error Resume Next
    Dim spAuditEntries As SPAuditEntryCollection = Nothing
    Dim spAudit As SPAudit = Nothing
    Dim spAuditEntry As SPAuditEntry = Nothing
    Dim spAuditQuery As SPAuditQuery = Nothing
    Dim _auditStartRange, _auditEndRange As DateTime
    Dim isProfileDataAvail As Boolean
    Dim xmlEventData As New XmlDocument()
    Dim spUsers As SPUserCollection = Nothing


    spUsers = Nothing
    isProfileDataAvail = False

    If Not web Is Nothing Then
      If Not list Is Nothing Then
        Err.Clear()
        ' spUsers is needed later to resolve audit user ids. If fetching it fails, the failure is
        ' logged and the loop still runs with Nothing.
        spUsers = web.SiteUsers
        If Err.Number <> 0 Then
          Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                           System.Reflection.MethodBase.GetCurrentMethod().Name + " - Get Users", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End If

        Err.Clear()
        ' "Last N Days" is a rolling window ending now. For example, with _reportDays = 7 at
        ' 10:00, the window starts at 10:00 seven days earlier. _reportDays is refreshed from the
        ' shared Common value only when no marquee text is set and Common reports that the day
        ' count changed.
        If (_dateRangeOption = "Last N Days") Then
          If String.IsNullOrEmpty(_marqueeText) Then
            If (Common.IsReportDaysDateRangeChanged) Then
              _reportDays = Common.ReportDays
            End If
          End If
          ''Update the Start Date
          _auditStartRange = Now.AddDays(-_reportDays)
          _auditEndRange = Now
        Else
          ' The fixed options write the shared Common.ReportStartDate and ReportEndDate first and
          ' then copy them into the local range. The shared values stay changed after this call
          ' returns.
          If (_dateRangeOption = "Today") Then
            Common.ReportStartDate = DateTime.Now.Date
            ' Midnight plus one day minus one second gives an inclusive end of 23:59:59 on the
            ' same day.
            Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
          ElseIf (_dateRangeOption = "Yesterday") Then
            Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
            Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
          ElseIf (_dateRangeOption = "This Week") Then
            ' Steps back one day at a time from today's midnight until the day matches the current
            ' culture's first day of week. The end is the present moment, so the current week is
            ' only partly covered.
            Common.ReportStartDate = DateTime.Now.Date
            Dim firstDayOfWeekObj As Object = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            While (Common.ReportStartDate.DayOfWeek <> firstDayOfWeekObj)
              Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
            End While
            Common.ReportEndDate = DateTime.Now

          ElseIf (_dateRangeOption = "Last Week") Then
            Common.ReportStartDate = DateTime.Now.Date
            Dim firstDayOfWeekObj As Object = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            While (Common.ReportStartDate.DayOfWeek <> firstDayOfWeekObj)
              Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
            End While
            ' After finding the start of the current week, moves back seven days. The end is that
            ' start plus seven days minus one second. If weeks start on Sunday, the window runs
            ' from the previous Sunday 00:00:00 to Saturday 23:59:59.
            Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
            Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
            Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
          ElseIf (_dateRangeOption = "Custom") Then
            ' Custom uses the stored dates as given. If the option matches none of these strings,
            ' the Common values left from an earlier call become the range.
            Common.ReportStartDate = _customStartDate
            Common.ReportEndDate = _customEndDate
          End If
          _auditStartRange = Common.ReportStartDate
          _auditEndRange = Common.ReportEndDate
        End If

        If Err.Number <> 0 Then
          Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                System.Reflection.MethodBase.GetCurrentMethod().Name + " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End If

        Err.Clear()
        Dim itemCol As SPListItemCollection = list.Items
        Dim filePath As New Dictionary(Of Guid, String)

        Dim progressShown As Boolean = False
        ' The audit object comes from the list. The query still needs RestrictToList below so that
        ' only this list's entries are returned.
        spAudit = list.Audit
        If Err.Number <> 0 Then
          Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                           System.Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Else
          ' The query starts scoped to the whole site collection and is narrowed by the
          ' restrictions that follow.
          spAuditQuery = New SPAuditQuery(web.Site)
          '' Get the audit logs for the specified scope
          If Err.Number <> 0 Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                             System.Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & web.Url)
          Else
            If Not spAuditQuery Is Nothing Then
              Pelvera.PELMEDOR.CommonFunctions.GetAuditAvailableData(web)
              ' Event type, list and both range ends are applied before one shared Err check, so a
              ' failure in any of them is logged under the same label.
              spAuditQuery.AddEventRestriction(auditEventType)
              spAuditQuery.RestrictToList(list)
              spAuditQuery.SetRangeStart(_auditStartRange)
              spAuditQuery.SetRangeEnd(_auditEndRange)
              If Err.Number <> 0 Then
                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                 System.Reflection.MethodBase.GetCurrentMethod().Name + " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & web.Url)
              Else
                If Not spAudit Is Nothing Then
                  ' Entries are only requested when both the audit object and a fully restricted
                  ' query exist.
                  spAuditEntries = spAudit.GetEntries(spAuditQuery)
                  If Err.Number <> 0 Then
                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                     System.Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                  Else
                    If Not spAuditEntries Is Nothing Then
                      ' _entryCount counts every returned entry, including entries the URL test
                      ' below will skip. _processedCount counts only the rows actually produced.
                      _entryCount = spAuditEntries.Count
                      If (Not String.IsNullOrEmpty(_marqueeText)) Then
                        ' The marquee is switched off once entries are in hand, and only when
                        ' marquee text was set.
                        TaskRunnerEvents.OnTaskRunnerMarquee(False)
                      End If
                      For Each spAuditEntry In spAuditEntries
                        ' The entry location gets a leading slash so it lines up with the
                        ' server-relative root-folder URL. With root "/sites/a/Docs", the entry
                        ' "sites/a/Docs/f.docx" passes. The trailing slash added to the root keeps
                        ' "/sites/a/Docs2/..." out, and it also excludes an entry for the root
                        ' folder itself.
                        Dim spAuditEntryURL = ("/" + spAuditEntry.DocLocation)
                        If spAuditEntryURL.StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) = True Then
                          ' Cancellation is checked only for entries that pass the location test,
                          ' before they are counted.
                          If ShouldCancelCollection() Then
                            Exit For
                          End If
                          _processedCount = _processedCount + 1
                          ' Keeps _entryCount at least 1 once a row is being processed, even if
                          ' reading Count failed and left it at zero.
                          If _entryCount = 0 Then
                            _entryCount = 1
                          End If
                          Dim recRow As DataRow
                          recRow = _reportTable.NewRow
                          recRow("Web URL") = web.Url
                          recRow("Web Title") = web.Title
                          recRow("List Name") = list.Title
                          Err.Clear()
                          ' Audit times are recorded in UTC. They are converted to the web's
                          ' regional time zone before being stored.
                          recRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(spAuditEntry.Occurred)
                          If Err.Number <> 0 Then
                            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                             System.Reflection.MethodBase.GetCurrentMethod().Name + " - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                          End If


                          Err.Clear()
                          recRow("Performed By") = CommonFunctions2.GetUserById(spUsers, spAuditEntry.UserId)
                          ''Get the Profile data if any
                          If (_reportLabel = "Audit Visited Items") And Not isProfileDataAvail Then
                            Dim fullName As String = ""
                            Dim displayName As String = ""
                            Dim designation As String = ""
                            Dim companyName As String = ""
                            ' User id -1 and the account named "System Account" get no lookup, and
                            ' their profile columns are stored as empty strings.
                            Select Case spAuditEntry.UserId.ToString
                              Case "-1" : ''DO Nothing
                              Case Else
                                Dim siteUser As SPUser = Nothing
                                siteUser = spUsers.GetByID(spAuditEntry.UserId)
                                If Not siteUser Is Nothing AndAlso Not siteUser.Name = "System Account" Then
                                  LoadUserDetails(siteUser, fullName, displayName, designation, companyName, isProfileDataAvail)
                                End If
                            End Select
                            recRow("Display Name") = displayName
                            recRow("Full Name") = fullName
                            recRow("Designation") = designation
                            recRow("Company Name") = companyName
                          End If

                          If Err.Number <> 0 Then
                            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                             System.Reflection.MethodBase.GetCurrentMethod().Name + " - Get User using UserID", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                          End If


                          ' These labels read EventData. It is wrapped in an <xml> root so that
                          ' bare text or several sibling elements still parse as one document. The
                          ' same XmlDocument is reused for every entry.
                          If _reportLabel = "Audit Copied Items" Or _reportLabel = "Audit Renamed Items" Or _reportLabel = "Audit Profile Changed" Then
                            Err.Clear()
                            xmlEventData.LoadXml("<xml>" & spAuditEntry.EventData & "</xml>")
                            If Err.Number <> 0 Then
                              Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                               System.Reflection.MethodBase.GetCurrentMethod().Name + " - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                            End If
                            If _reportLabel = "Audit Copied Items" Then
                              recRow("Source URL") = spAuditEntry.DocLocation
                              If Not xmlEventData Is Nothing Then
                                recRow("Destination URL") = xmlEventData.InnerText
                              End If
                              ' An item that cannot be found leaves its name empty.
                              recRow("Source Item Name") = web.GetListItem(spAuditEntry.DocLocation).Name
                              ' The destination is the whole inner text of the wrapped event data.
                              ' For copy events that text is used directly as the target URL.
                              recRow("Destination Item Name") = web.GetListItem(xmlEventData.InnerText).Name
                            ElseIf _reportLabel = "Audit Renamed Items" Then
                              recRow("Old Name") = spAuditEntry.DocLocation
                              If Not xmlEventData Is Nothing Then
                                recRow("New Name") = xmlEventData.InnerText
                              End If
                            ElseIf _reportLabel = "Audit Profile Changed" Then
                              If Not xmlEventData Is Nothing Then
                                ' ChildNodes(0) is the <xml> wrapper added above. Its ContentType
                                ' child must carry Name and Group attributes, or the row keeps
                                ' those columns empty after the skipped statement.
                                recRow("Content Type Name") = xmlEventData.ChildNodes(0).Item("ContentType").Attributes.GetNamedItem("Name").InnerText
                                recRow("Group Name") = xmlEventData.ChildNodes(0).Item("ContentType").Attributes.GetNamedItem("Group").InnerText
                              End If
                            End If
                          Else
                            ' Labels that do not read EventData store the raw audit location as
                            ' the item URL.
                            recRow("Item URL") = spAuditEntry.DocLocation
                          End If


                          ' The item-type and item-name columns are filled for every label except
                          ' "Audit Profile Changed".
                          If _reportLabel <> "Audit Profile Changed" Then
                            Dim itemUid As Guid = spAuditEntry.ItemId

                            'GET Item Name
                            If _reportLabel <> "Audit Deleted Items" Then

                              Select Case spAuditEntry.ItemType
                                Case SPAuditItemType.Document
                                  recRow("Item Type") = "Document"
                                  Dim spListItem As SPListItem = list.GetItemByUniqueId(itemUid)
                                  If Not spListItem Is Nothing Then
                                    ' The found item counts only when its UniqueId matches the
                                    ' audited id. A mismatch or Nothing stores "NA".
                                    If itemUid.ToString = spListItem.UniqueId.ToString Then
                                      recRow("Item Name") = spListItem.Name
                                    Else
                                      recRow("Item Name") = "NA"
                                    End If
                                  Else
                                    recRow("Item Name") = "NA"
                                  End If

                                Case SPAuditItemType.Folder
                                  recRow("Item Type") = "Folder"
                                  ' Folders are resolved through the web by unique id and checked
                                  ' the same way as list items.
                                  Dim spFolder As SPFolder = web.GetFolder(itemUid)
                                  If Not spFolder Is Nothing Then
                                    If spFolder.UniqueId.ToString = itemUid.ToString Then
                                      recRow("Item Name") = spFolder.Name
                                    Else
                                      recRow("Item Name") = "NA"
                                    End If
                                  Else
                                    recRow("Item Name") = "NA"
                                  End If


                                Case SPAuditItemType.List
                                  recRow("Item Type") = "List"
                                  ' For list-level entries the list being reported on supplies the
                                  ' name.
                                  recRow("Item Name") = list.Title
                                Case SPAuditItemType.ListItem
                                  recRow("Item Type") = "ListItem"
                                  Dim spListItem As SPListItem = list.GetItemByUniqueId(itemUid)
                                  If Not spListItem Is Nothing Then
                                    If itemUid.ToString = spListItem.UniqueId.ToString Then
                                      recRow("Item Name") = spListItem.Name
                                    Else
                                      recRow("Item Name") = "NA"
                                    End If
                                  Else
                                    recRow("Item Name") = "NA"
                                  End If

                                Case SPAuditItemType.Site
                                  recRow("Item Type") = "Site"
                                  ' The placeholder name is replaced by the title of the web
                                  ' opened from the entry's SiteId. Both objects are opened here,
                                  ' so they are disposed here. Under Resume Next a failure between
                                  ' open and Dispose still reaches Dispose.
                                  recRow("Item Name") = "siteCollection"
                                  Dim siteGuid As Guid = spAuditEntry.SiteId
                                  Dim site As New SPSite(siteGuid)
                                  Dim siteWeb As SPWeb = site.OpenWeb
                                  recRow("Item Name") = siteWeb.Title
                                  siteWeb.Dispose()
                                  site.Dispose()
                                Case SPAuditItemType.Web
                                  recRow("Item Type") = "Web"
                                  recRow("Item Name") = "WebSite"
                                  ' The Web case also opens by SiteId, so the stored name is the
                                  ' title of the web opened from the site collection, the same
                                  ' lookup as the Site case.
                                  Dim siteGuid As Guid = spAuditEntry.SiteId
                                  Dim site As New SPSite(siteGuid)
                                  Dim siteWeb As SPWeb = site.OpenWeb
                                  recRow("Item Name") = siteWeb.Title
                                  siteWeb.Dispose()
                                  site.Dispose()
                              End Select
                            Else
                              recRow("Item Type") = [Enum].GetName(GetType(SPAuditItemType), spAuditEntry.ItemType)
                            End If
                          End If
                          Err.Clear()
                          ' Each row is added and then pushed through the adapter at once, so
                          ' every kept entry causes its own database update.
                          _reportTable.Rows.Add(recRow)
                          If Not recRow Is Nothing Then
                            recRow = Nothing
                          End If
                          _reportAdapter.Update(_reportTable)
                          ' Progress is reported only once per call, naming the first kept entry,
                          ' always with a value of 0.
                          If progressShown = False Then
                            ReportProgress("Retrieving audit details for '" & spAuditEntry.DocLocation & "' in '" & list.Title & "'", 0)
                            progressShown = True
                          End If
                          filePath.Clear()
                          ' This check covers the row add, the adapter update and the progress
                          ' report, since Err was last cleared before them.
                          If Err.Number <> 0 Then
                            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                             System.Reflection.MethodBase.GetCurrentMethod().Name + " - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                          End If
                        End If

                      Next
                    Else
                      ' This branch is reached when GetEntries raised no error but returned no
                      ' collection.
                      Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                       System.Reflection.MethodBase.GetCurrentMethod().Name + " - Audit Entries is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If
                  End If
                Else
                  Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                                   System.Reflection.MethodBase.GetCurrentMethod().Name + " - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If
              End If
            Else
              Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                               System.Reflection.MethodBase.GetCurrentMethod().Name + " - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End If
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The profile values come back through the ByRef arguments. They change only when a directory
  ''' server is configured, the user has a non-empty SID, and GetADUserProperties sets them.
  ''' Otherwise the caller's values stay as they were.
  ''' </summary>
  Private Sub LoadUserDetails(ByVal user As SPUser, ByRef fullname As String, ByRef displayname As String, ByRef designation As String, ByRef companyname As String, ByRef isProfileDataAvail As Boolean, Optional ByRef sid As String = "")
    ' Unlike the caller, this routine uses Try/Catch. Any exception is logged with the user's
    ' name, and values already written to the ByRef arguments are kept.
    Try
      Dim directoryServerConnectOption As String = ""
      Dim directoryServerName As String = ""
      Dim stSearchResult As String = ""
      Dim adSearchScope As String = ""
      Dim directoryServerUserName As String = ""
      Dim directoryServerPassword As String = ""
      Dim adEncPassword As String = ""
      Dim exclOUs As String = ""
      Dim incNestedGrps As String = ""
      Dim inclLocal As String = ""
      Dim exclADACCs As String = ""
      Dim daysSinceDatabaseLastTruncation As Integer = 2
      Dim lastTruncationDate As System.DateTime = Date.MinValue
      Dim isTruncationDisabled As Boolean = False
      Dim smtpServerName As String = ""
      Dim emailSenderAddress As String = ""
      Dim publishPath As String = ""
      Dim publishFormat As String = ""
      Dim publishOption As String = ""
      Dim userSid As String
      ' Reads the shared server settings. Here only the directory server name, connect option,
      ' user name and password are used. The first seven arguments are passed as empty strings.
      Common.GetServerSettingsfromXML("", "", "", "", "", "", "", directoryServerName, directoryServerConnectOption, directoryServerUserName, directoryServerPassword, daysSinceDatabaseLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)

      ' With this option the stored credentials are cleared, so empty user name and password are
      ' passed to the directory lookup.
      If directoryServerConnectOption = "Use currently logged on user" Then
        directoryServerUserName = ""
        directoryServerPassword = ""
      End If

      ' An empty server name means no directory lookup at all.
      If Not directoryServerName = "" Then
        Dim xmlUserData As XmlDocument = New XmlDocument
        xmlUserData.LoadXml(user.Xml)
        If xmlUserData Is Nothing Then
          Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetADUserDetails()", Err.Number & vbTab & Err.Description & vbTab & "Error in loading xml data")
        Else
          ' The SID is read from the Sid attribute of the first node of the user's XML. An empty
          ' SID skips the lookup.
          userSid = xmlUserData.FirstChild.Attributes("Sid").Value.ToString
          If userSid = "" Then
          Else
            ' Directory properties are looked up by server, credentials, account name and SID.
            ' This call alone may fill the four profile values and set isProfileDataAvail.
            Common.GetADUserProperties(directoryServerName, directoryServerUserName, directoryServerPassword, user.Name, userSid, fullname, displayname, designation, companyname, isProfileDataAvail)
          End If
        End If
        xmlUserData = Nothing
      End If
    Catch ex As Exception
      Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                       "GetADUserDetails()", ex.Message & " - " & user.Name)
    End Try
  End Sub
#End Region

End Class
