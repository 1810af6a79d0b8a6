' Builds an audit report for a SharePoint list by turning a named date-range option into start and
' end times, querying the list's audit log for one event type in that window, and writing one row
' per audit entry into the shared report table. GenerateReport is the entry point: for report
' scope 3 it maps the report label to one or more audit event types and hands each to
' FillAuditReport or GenerateAuditReport, and for other scopes it counts the matching lists and
' enumerates them. _entryCount and _processedCount drive progress reporting, and _reportTable with
' _reportAdapter receive the output. The computed range is kept in Common.ReportStartDate and
' Common.ReportEndDate.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter



#Region "Methods"

    ''' <summary>
    ''' Does nothing unless both the web and the list are supplied. Each audit entry of the given
    ''' event type in the chosen range becomes a row that is saved through the adapter as soon as it
    ''' is added.
    ''' </summary>
    Public Sub WriteAuditEntries(ByVal swObjWeb As SPWeb, _
       ByVal spList As SPList, _
       ByVal spAuditEventType As SPAuditEventType, ByVal AuditEventType As String)

        Dim swObjAudit As SPAudit = Nothing
        Dim swObjAditEntries As SPAuditEntryCollection = Nothing
        Dim swObjAditEntry As SPAuditEntry = Nothing
        Dim swObjAditQuery As SPAuditQuery = Nothing
        Dim rangeStartSystemDate As System.DateTime
        Dim rangeEndSystemDate As System.DateTime
        Dim swObjXmlDoc As New XmlDocument
        Dim swObjUsersWeb As SPUserCollection = Nothing
        Dim itemsFound As Integer
        itemsFound = 0
        If Not IsNothing(swObjWeb) AndAlso Not IsNothing(spList) Then
            ' The site users are read once here so that each entry's user id can be resolved to a
            ' name later in the loop.
            swObjUsersWeb = swObjWeb.SiteUsers
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Users", Err.Number & vbTab & Err.Description & vbTab & swObjWeb.Url)
            End If
            Err.Clear()
            ' A zero day count clears the shared report-days flag in Common.
            If _reportDays = 0 Then
                Common.ReportDaysOptionSelected = False
            End If
            ' For "Last N Days" the window is now minus _reportDays up to now. _reportDays is
            ' refreshed from Common.ReportDays only when there is no marquee text and Common
            ' reports the range as changed. For example, 7 days at 10:00 on a Wednesday starts at
            ' 10:00 on the previous Wednesday.
            If _dateRangeOption = "Last N Days" Then
                If String.IsNullOrEmpty(_marqueeText) Then
                    If Common.IsReportDaysDateRangeChanged Then
                        _reportDays = Common.ReportDays
                    End If
                End If
                rangeStartSystemDate = Now.AddDays(-_reportDays)
                rangeEndSystemDate = Now
            Else
                If _dateRangeOption = "Today" Then
                    ' "Today" runs from midnight to one second before the next midnight, so
                    ' 00:00:00 to 23:59:59 of the current date.
                    Common.ReportStartDate = DateTime.Now.Date
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(+1).AddSeconds(-1)
                ElseIf _dateRangeOption = "Yesterday" Then
                    Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(+1).AddSeconds(-1)
                ElseIf _dateRangeOption = "This Week" Then
                    Common.ReportStartDate = Now.Date
                    ' Steps back one day at a time until it reaches the current culture's first
                    ' day of the week. With Sunday as the first day, a Wednesday goes back three
                    ' days to Sunday at 00:00.
                    While (Common.ReportStartDate.DayOfWeek <> Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek)
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                    End While
                    Common.ReportEndDate = DateTime.Now
                ElseIf _dateRangeOption = "Last Week" Then
                    Common.ReportStartDate = Now.Date
                    While (Common.ReportStartDate.DayOfWeek <> Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek)
                        Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                    End While
                    ' "Last Week" moves back a further seven days from this week's start and ends
                    ' one second before this week's start. With Sunday as the first day, that
                    ' covers the previous Sunday 00:00:00 through Saturday 23:59:59.
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                    Common.ReportEndDate = Common.ReportStartDate.AddDays(+7)
                    Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
                ElseIf _dateRangeOption = "Custom" Then
                    ' Custom dates are used exactly as stored, with no rounding to day boundaries.
                    Common.ReportStartDate = _customStartDate
                    Common.ReportEndDate = _customEndDate
                End If
                ' If the option matches none of the names above, whatever values Common already
                ' holds are used as the range.
                rangeStartSystemDate = Common.ReportStartDate
                rangeEndSystemDate = Common.ReportEndDate
            End If
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & swObjWeb.Url)
            End If
            Err.Clear()
            swObjAudit = spList.Audit
            Err.Clear()
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & swObjWeb.Url)
            Else
                ' The query starts out scoped to the web's site collection and is then narrowed to
                ' one event type, one list and the computed time window.
                swObjAditQuery = New SPAuditQuery(swObjWeb.Site)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Query", Err.Number & vbTab & Err.Description & vbTab & swObjWeb.Url)
                Else
                    If Not IsNothing(swObjAditQuery) Then
                        CommonFunctions.GetAuditAvailableData(swObjWeb)
                        swObjAditQuery.AddEventRestriction(spAuditEventType)
                        swObjAditQuery.RestrictToList(spList)
                        swObjAditQuery.SetRangeStart(rangeStartSystemDate)
                        swObjAditQuery.SetRangeEnd(rangeEndSystemDate)
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Set Audit Query filter values", Err.Number & vbTab & Err.Description & vbTab & swObjWeb.Url)
                        Else
                            If Not IsNothing(swObjAudit) Then
                                swObjAditEntries = swObjAudit.GetEntries(swObjAditQuery)
                                If Not IsNothing(swObjAditEntries) Then
                                    ' The entry count becomes the progress denominator for this
                                    ' list, replacing the placeholder value set in GenerateReport.
                                    _entryCount = swObjAditEntries.Count
                                    If Not String.IsNullOrEmpty(_marqueeText) Then
                                        ' The indeterminate marquee is switched off once a real
                                        ' entry count is known.
                                        TaskRunnerEvents.OnTaskRunnerMarquee(False)
                                    End If
                                    Dim displayLineStatus As Boolean = False
                                    For Each swObjAditEntry In swObjAditEntries
                                        ' Cancellation is checked before each entry. Rows already
                                        ' added and saved stay in the table and data source.
                                        If ShouldCancelCollection() Then Exit Sub
                                        _processedCount += 1
                                        If _entryCount = 0 Then
                                            _entryCount = 1
                                        End If
                                        Dim drListRow As DataRow = _reportTable.NewRow()
                                        drListRow("Web URL") = swObjWeb.Url
                                        drListRow("Web Title") = swObjWeb.Title
                                        drListRow("List Name") = spList.Title
                                        drListRow("Item URL") = swObjAditEntry.DocLocation
                                        Dim itemId As Guid = swObjAditEntry.ItemId
                                        Try
                                            ' Resolves the item name from the audit entry's item
                                            ' id. If the lookup throws, the name becomes "NA". If
                                            ' no matching item is returned, it falls back to the
                                            ' inner text of swObjXmlDoc.
                                            Dim item As SPListItem = spList.GetItemByUniqueId(itemId)
                                            If Not item Is Nothing Then
                                                If itemId.ToString() = item.UniqueId.ToString() Then
                                                    drListRow("Item Name") = item.Name
                                                Else
                                                    If Not swObjXmlDoc Is Nothing Then
                                                        drListRow("Item Name") = swObjXmlDoc.InnerText
                                                    Else
                                                        drListRow("Item Name") = "NA"
                                                    End If
                                                End If
                                            Else
                                                If Not swObjXmlDoc Is Nothing Then
                                                    drListRow("Item Name") = swObjXmlDoc.InnerText
                                                Else
                                                    drListRow("Item Name") = "NA"
                                                End If
                                            End If
                                        Catch ex As Exception
                                            drListRow("Item Name") = "NA"
                                        End Try
                                        drListRow("Event Name") = swObjAditEntry.EventName
                                        drListRow("Item Type") = swObjAditEntry.ItemType
                                        drListRow("Event Data") = swObjAditEntry.EventData.ToString()
                                        ' Audit timestamps are stored in UTC, so they are
                                        ' converted to the web's regional time zone before being
                                        ' written.
                                        drListRow("Occurred") = swObjWeb.RegionalSettings.TimeZone.UTCToLocalTime(swObjAditEntry.Occurred)
                                        ' The user id is resolved against the site users collected
                                        ' earlier, and the raw id is also kept in its own column.
                                        drListRow("Performed By") = CommonFunctions2.GetUserById(swObjUsersWeb, CStr(swObjAditEntry.UserId))
                                        drListRow("Performed By ID") = swObjAditEntry.UserId
                                        If Not drListRow Is Nothing Then
                                            _reportTable.Rows.Add(drListRow)
                                        End If
                                        If Not drListRow Is Nothing Then
                                            drListRow = Nothing
                                        End If
                                        If Not _reportTable Is Nothing Then
                                            ' The adapter is updated after every row, so each
                                            ' entry is pushed to the data source as it is added
                                            ' rather than in one batch at the end.
                                            _reportAdapter.Update(_reportTable)
                                        End If
                                        ' The progress line is reported only for the first entry
                                        ' of each call, which avoids one message per entry.
                                        If Not displayLineStatus Then
                                            ReportProgress("Retrieving audit details for '" + swObjAditEntry.DocLocation + "' in '" + spList.Title + "'", 0)
                                            displayLineStatus = True
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chooses between the audit-log report and the list enumeration, based on _reportScope.
    ''' </summary>
    Private Sub GenerateReport()
        ' Lets each step continue after a runtime error. The Err.Number checks after each call
        ' decide whether to log the failure and skip the dependent step.
        On Error Resume Next
        ' Starts _entryCount at 1 so the progress denominator is never zero before a real count is
        ' known.
        _entryCount = 1
        _processedCount = 0
        ReportProgress("Working on '" + _siteUrl + "'", 0)
        Dim spAuditEventType, spAuditEventType1 As SPAuditEventType
        Dim spList As SPListCollection
        If _reportScope = 3 Then
            '----- Calculating Audit Log Value 
            _entryCount = 1
            Err.Clear()
            ' The combined "Audit Item Actions" label is expanded into three event types: created,
            ' updated and deleted. Each is filled separately into the same report. A failure
            ' resolving the created or updated type is logged and processing moves on to the next
            ' type.
            If _reportLabel = "Audit Item Actions" Then
                Err.Clear()
                spAuditEventType = CommonFunctions2.GetAuditEventType("Audit Created Items")
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                Else
                    FillAuditReport(_currentWeb, _currentList, spAuditEventType, "Audit Created Items")
                End If
                Err.Clear()
                spAuditEventType1 = CommonFunctions2.GetAuditEventType("Audit Updated Items")
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                Else
                    FillAuditReport(_currentWeb, _currentList, spAuditEventType1, "Audit Updated Items")
                End If

                Err.Clear()
                spAuditEventType1 = CommonFunctions2.GetAuditEventType("Audit Deleted Items")
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                    ' The deleted-items step is the last one, so the method exits here whether it
                    ' failed or succeeded.
                    Exit Sub
                Else
                    FillAuditReport(_currentWeb, _currentList, spAuditEventType1, "Audit Deleted Items")
                    Exit Sub
                End If
            Else
                ' Any other label maps directly to a single event type, which goes through
                ' GenerateAuditReport instead of FillAuditReport.
                spAuditEventType = CommonFunctions2.GetAuditEventType(_reportLabel)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", MethodBase.GetCurrentMethod.Name & " - Get Audit Event", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
                Else
                    GenerateAuditReport(_currentWeb, _currentList, spAuditEventType)
                End If
            End If
        Else
            spList = _currentWeb.Lists
            ' For scopes other than 3, progress is measured against the number of lists that match
            ' the template filter, converted to Integer, before the lists are enumerated.
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))
            EnumerateLists2(_currentWeb, spList)
        End If


    End Sub

#End Region


End Class
