' Writer moved out of SiteReportGenerator.AuditInfo.vb (Audit Log Trimming).
' SiteUsageReports builds it into its SiteUsageReporter; SiteReports' copy of the class is not built.
Partial Public Class SiteUsageReporter

    Public Sub WriteDeletedEntriesAuditInfo(ByVal web As SPWeb, ByVal auditEntries As SPAuditEntryCollection)

        Dim auditEntry As SPAuditEntry

        Dim performedBy As String

        Dim rowCount As Integer

        ' The site user collection is read once and reused to turn each entry's UserId into a
        ' name.
        Dim siteUsers As SPUserCollection = web.SiteUsers
        rowCount = 0

        If Not web Is Nothing Then
            Dim statusShown As Boolean = False
            ' Each audit entry becomes one report row. A cancellation request stops the loop, but
            ' rows already saved stay in the database.
            For Each auditEntry In auditEntries

                If IsCancellationRequested() Then Return

                Dim reportRow As DataRow = _reportTable.NewRow

                reportRow.Item("Web URL") = web.Url
                reportRow.Item("Web Title") = web.Title
                ' Occurred is stored in UTC and shown in the web's regional time zone.
                reportRow.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                performedBy = CommonFunctions2.GetUserByID2(siteUsers, auditEntry.UserId)
                reportRow.Item("Performed By") = performedBy
                reportRow.Item("Performed By ID") = auditEntry.UserId

                Dim eventXml As XmlDocument = New XmlDocument
                ' EventData is wrapped in a root element so that content with several top-level
                ' elements can be parsed. ChildNodes(0) below is that wrapper.
                eventXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")

                Dim endDateText, rowsText As String
                If eventXml IsNot Nothing Then

                    Try

                        Try

                            ' If DeleteEntriesInfo or Rows is missing, or its text is not an
                            ' integer, the cell is left empty and the EndDate step still runs.
                            rowsText = eventXml.ChildNodes(0)("DeleteEntriesInfo").Item("Rows").InnerText
                            reportRow.Item("Number of Rows Deleted") = Integer.Parse(rowsText)
                        Catch ex As Exception
                            reportRow.Item("Number of Rows Deleted") = ""
                        End Try

                        endDateText = eventXml.ChildNodes(0)("DeleteEntriesInfo").Item("EndDate").InnerText
                        ' EndDate is parsed with the current culture and converted from UTC. Any
                        ' failure leaves "Date Last Deleted" empty.
                        reportRow.Item("Date Last Deleted") = web.RegionalSettings.TimeZone.UTCToLocalTime(DateTime.Parse(endDateText))

                    Catch ex As Exception
                        reportRow.Item("Date Last Deleted") = ""
                    End Try
                End If

                _reportTable.Rows.Add(reportRow)
                reportRow = Nothing
                ' Saving after each row and then clearing the table keeps at most one row in
                ' memory.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                ' Only the first entry of the collection produces a status message.
                If statusShown = False Then
                    UpdateStatus("Retrieving audit details for '" & auditEntry.DocLocation.ToString & "' in '" & web.Title & "'", 0)
                    statusShown = True
                End If
            Next
        End If
    End Sub
End Class
