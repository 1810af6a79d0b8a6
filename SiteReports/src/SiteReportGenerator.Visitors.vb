' Fills report tables in the application database with one row per site visitor and one
' hit-summary row per site, drawing either on SharePoint's last-month usage report or on hit rows
' already stored in the database. Every write follows the same cycle: add one row to a DataTable,
' call the adapter's Update to insert it, then clear the table, so each table holds at most one
' row at a time. _reportScope steers the walk: 3 refreshes the status label on every row, and 1 or
' 2 also visits the subsites the current user can reach, checking for cancellation before each
' one. The hits-summary methods dispose the SPWeb they are given, while WriteVisitorsFromUsageData
' disposes only the child webs it opens itself. Errors are logged and swallowed, so one bad site
' or row does not stop the scan, and the nested RegionalSettingsInfo turns a web's regional
' settings into display strings.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
  Implements IPermissionReporter

  ''' <summary>
  ''' Passed as the second argument to UpdateStatusLabel by both hits-summary methods, but only read
  ''' in this part of the class, so they pass whatever value it currently holds (0 by default).
  ''' </summary>
  Dim currentBrowserRecord As Integer

  ''' <summary>
  ''' Copies visitor rows into _reportTable for one site: source columns 0, 1, 2, 3 go to report
  ''' columns 2, 3, 5, 6, and column 4 is always null. A Nothing table returns without writing
  ''' anything, while an empty table writes one placeholder row so the site still appears in the
  ''' report.
  ''' </summary>
  Private Sub WriteVisitorDetails(ByVal site As SPWeb, ByVal visits As DataTable)
    Try
      Dim visitor, newRow As DataRow
      Dim visitorRows As DataRowCollection
      visitorRows = Nothing
      If visits Is Nothing Then
        Return
      End If
      ' With zero rows the Else branch writes the placeholder; visitorRows stays Nothing in that
      ' case.
      If visits.Rows.Count > 0 Then
        visitorRows = visits.Rows
        If visitorRows.Count > 0 Then
          For Each visitor In visitorRows
            If (_reportScope = 3) Then
              UpdateStatusLabel("Retrieving " & _reportName & " information for '" & IIf(site.Title.ToString <> "", site.Title, site.Url) & "'", 0)
            End If
            If Not (visitor Is Nothing) Then
              Try
                newRow = _reportTable.NewRow()
                newRow("Web Title") = site.Title
                newRow("Web URl") = site.Url
                ' ToString turns a DBNull cell into an empty string, so null source values are
                ' stored as "" and never as null.
                newRow(2) = visitor(0).ToString()
                newRow(3) = visitor(1).ToString()
                newRow(4) = DBNull.Value
                newRow(5) = visitor(2).ToString()
                newRow(6) = visitor(3).ToString()
                _reportTable.Rows.Add(newRow)
                If Not newRow Is Nothing Then
                  newRow = Nothing
                End If
                ' Rows added with NewRow/Add are in the Added state, so Update issues an insert
                ' for this single row. Clearing afterwards drops it from memory without queuing a
                ' delete, ready for the next visitor.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
              Catch ex As Exception
                ' A failure on one visitor is logged with the site URL and the loop moves on to
                ' the next row.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnIISLog()", ex.Message + vbTab + site.Url)
              End Try
            End If
          Next
        End If
      Else
        ' Placeholder row: counts in columns 3 and 6 are 0, and the other data columns are null.
        newRow = _reportTable.NewRow()
        newRow("Web Title") = site.Title
        newRow("Web URl") = site.Url
        newRow(2) = DBNull.Value
        newRow(3) = 0
        newRow(4) = DBNull.Value
        newRow(5) = DBNull.Value
        newRow(6) = 0
        _reportTable.Rows.Add(newRow)
        If Not newRow Is Nothing Then
          newRow = Nothing
        End If
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
      End If
      If Not visitorRows Is Nothing Then
        visitorRows = Nothing
      End If
      If Not visits Is Nothing Then
        visits = Nothing
      End If
    Catch ex As Exception
      ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsDetailsIntoDBFromWorkTable()", ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Writes last month's per-user usage report for one site into _reportTable, then, for scope 1 or
  ''' 2, passes each accessible subsite to WriteSiteVisitorsInfoIntoDB2. Usage column i lands in
  ''' report column 2 + i, so the report table needs at least two more columns than the usage table
  ''' has.
  ''' </summary>
  Private Sub WriteVisitorsFromUsageData(ByVal site As SPWeb)
    Try
      ' Sites that are Nothing or fail CommonFunctions2.IsValidUrl are skipped entirely, including
      ' their subsites.
      If Not (site Is Nothing) AndAlso (CommonFunctions2.IsValidUrl(site.Url, _includeHidden, False, Nothing)) Then
        Dim siteUsageRows As DataRowCollection = Nothing
        Dim visitorDataTable As New DataTable()
        ' GetUsageData replaces the empty table created on the line above.
        visitorDataTable = site.GetUsageData(Microsoft.SharePoint.Administration.SPUsageReportType.user, SPUsagePeriodType.lastMonth)
        If Not (visitorDataTable Is Nothing) AndAlso (visitorDataTable.Rows.Count > 0) Then
          siteUsageRows = visitorDataTable.Rows
          For Each siteUsageVisitorRow As DataRow In siteUsageRows
            If (_reportScope = 3) Then
              UpdateStatusLabel("Retrieving " & _reportName & " information for '" & IIf(site.Title.ToString <> "", site.Title, site.Url) & "'", 0)
            End If
            If Not siteUsageVisitorRow Is Nothing Then
              Try
                Dim newSiteUsageRow As DataRow = _reportTable.NewRow()
                newSiteUsageRow("Web Title") = site.Title
                newSiteUsageRow("Web URl") = site.Url
                For i As Integer = 0 To visitorDataTable.Columns.Count - 1
                  ' Empty cells are written as "" and are never parsed, including in the date
                  ' column.
                  If siteUsageVisitorRow(i).ToString() <> "" Then
                    ' Usage column 3 is the only one treated as a date, and it is stored in report
                    ' column 5.
                    If i = 3 Then
                      Dim usageStartDateTime As DateTime = DateTime.UtcNow

                      ' Parsing follows the site's own locale with user overrides off, so
                      ' "03/04/2010" reads as March 4 under en-US but as 3 April under en-GB.
                      ' AssumeUniversal with AdjustToUniversal keeps the value in UTC. If TryParse
                      ' fails, it overwrites the UtcNow default with DateTime.MinValue, and that
                      ' value is what gets written after the log entry.
                      Dim usageCulture As New CultureInfo(site.Locale.LCID, False)
                      If (Not DateTime.TryParse(siteUsageVisitorRow(i), usageCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, usageStartDateTime)) Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnUsageData()", "Unable to parse usage datetime string (assume universal) to datetime object", siteUsageVisitorRow(i))
                      End If

                      newSiteUsageRow(2 + i) = usageStartDateTime
                    Else
                      newSiteUsageRow(2 + i) = siteUsageVisitorRow(i).ToString()
                    End If
                  Else
                    newSiteUsageRow(2 + i) = ""
                  End If
                Next i
                _reportTable.Rows.Add(newSiteUsageRow)
                If Not newSiteUsageRow Is Nothing Then
                  newSiteUsageRow = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
              Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnUsageData()", ex.Message + vbTab + site.Url)
              End Try
            End If
          Next siteUsageVisitorRow
        End If
        If Not siteUsageRows Is Nothing Then
          siteUsageRows = Nothing
        End If
        If Not visitorDataTable Is Nothing Then
          visitorDataTable = Nothing
        End If
        ' Scope 1 or 2 recurses downward. GetSubwebsForCurrentUser returns only the child webs the
        ' running account can access.
        If ((_reportScope = 2) Or (_reportScope = 1)) Then
          Dim subsites As SPWebCollection = site.GetSubwebsForCurrentUser()
          For Each childSite As SPWeb In subsites
            Try
              ' Returning inside the Try still runs Finally, so the current child is disposed even
              ' when the scan is cancelled.
              If CheckIsScanCanceled() Then
                Return
              End If
              CheckSitePermissions(childSite)
              UpdateStatusLabel("Retrieving " & _reportName & " information for '" & IIf(childSite.Title.ToString <> "", childSite.Title, childSite.Url) & "'", 0)
              WriteSiteVisitorsInfoIntoDB2(childSite)
            Catch ex As Exception
              ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnUsageData()", ex.Message + vbTab + childSite.Url)
            Finally
              ' Each child SPWeb opened by the enumeration is disposed here, whether it succeeded,
              ' failed or was cancelled.
              childSite.Dispose()
            End Try
          Next
          subsites = Nothing
        End If
      End If
    Catch ex As Exception
      ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnUsageData()", ex.Message + vbTab + site.Url)
    End Try
  End Sub

  ''' <summary>
  ''' Builds one hit-summary row per usage-report row for a site and inserts it into the
  ''' SiteUsageTempTable for the current task, then, for scope 1 or 2, passes each accessible
  ''' subsite to WriteSiteHitsSummary. Usage columns 1 to 4 map to Total Hits, Last 31 day hits,
  ''' Recent Day and Recent Day Hits, and column 0 is not used.
  ''' </summary>
  Private Sub WriteHitsSummaryFromUsage(ByVal site As SPWeb)
    Try
      If Not (site Is Nothing) AndAlso (CommonFunctions2.IsValidUrl(site.Url, _includeHidden, False, Nothing)) Then
        Dim sqlCommandBuilder As New SqlCommandBuilder()
        Dim siteUsageDataTable As New DataTable()
        Dim siteUsageApapter As New SqlDataAdapter()
        siteUsageDataTable = site.GetUsageData(Microsoft.SharePoint.Administration.SPUsageReportType.user, SPUsagePeriodType.lastMonth)
        siteUsageApapter = Nothing
        sqlCommandBuilder = Nothing
        ' A null usage table still disposes the site before returning.
        If (siteUsageDataTable Is Nothing) Then
          site.Dispose()
          Return
        End If
        Dim siteUsageRows As DataRowCollection = siteUsageDataTable.Rows
        Dim siteUsageTempDataTable As New DataTable()
        ' "WHERE 1=2" matches no rows, so Fill loads only the column schema. SqlCommandBuilder
        ' derives the INSERT command from the same SELECT, which lets Update insert the rows added
        ' below.
        Dim siteUsageTempApapter As New SqlDataAdapter("SELECT * FROM  SiteUsageTempTable" + Common.TaskTableName + " WHERE 1=2", DbConnection)
        Dim sqlTempCommandBuilder As New SqlCommandBuilder(siteUsageTempApapter)
        siteUsageTempApapter.InsertCommand = sqlTempCommandBuilder.GetInsertCommand()
        siteUsageTempApapter.Fill(siteUsageTempDataTable)
        If _reportScope = 3 Then
          ' In single-site scope EntryCount is set to the number of usage rows about to be
          ' written.
          EntryCount = siteUsageRows.Count
        End If
        If Not siteUsageTempDataTable Is Nothing Then
          For Each siteUsageDataRow As DataRow In siteUsageRows
            Dim newsiteUsageRow As DataRow = siteUsageTempDataTable.NewRow()
            If (_reportScope = 3) Then
              UpdateStatusLabel("Retrieving " & _reportName & " information for '" & IIf(site.Title.ToString <> "", site.Title, site.Url) & "'", currentBrowserRecord)

            End If
            newsiteUsageRow("Web URL") = site.Url
            newsiteUsageRow("Web Title") = site.Title
            newsiteUsageRow("Total Hits") = siteUsageDataRow(1)
            newsiteUsageRow("Last 31 day hits") = siteUsageDataRow(2)
            Dim dtReturn As DateTime = DateTime.UtcNow
            Dim usageCulture As New CultureInfo(site.Locale.LCID, False)
            ' Same locale-aware UTC parse as the visitor path; on failure TryParse leaves
            ' DateTime.MinValue in dtReturn, and that value is stored.
            If (Not DateTime.TryParse(siteUsageDataRow(3), usageCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, dtReturn)) Then
              ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", siteUsageDataRow(3))
            End If
            newsiteUsageRow("Recent Day") = dtReturn
            newsiteUsageRow("Recent Day Hits") = siteUsageDataRow(4)

            siteUsageTempDataTable.Rows.Add(newsiteUsageRow)
            If Not newsiteUsageRow Is Nothing Then
              newsiteUsageRow = Nothing
            End If
            siteUsageTempApapter.Update(siteUsageTempDataTable)
            siteUsageTempDataTable.Rows.Clear()
          Next siteUsageDataRow
        End If
        If Not siteUsageTempApapter Is Nothing Then
          siteUsageTempApapter = Nothing
        End If
        If Not siteUsageRows Is Nothing Then
          siteUsageRows = Nothing
        End If
        If Not siteUsageDataTable Is Nothing Then
          siteUsageDataTable = Nothing
        End If
        If ((_reportScope = 2) Or (_reportScope = 1)) Then
          Dim subsites As SPWebCollection = site.GetSubwebsForCurrentUser()
          For Each childSite As SPWeb In subsites
            ' On cancellation both the current child and the parent site are disposed before
            ' leaving.
            If CheckIsScanCanceled() Then
              childSite.Dispose()
              site.Dispose()
              Return
            End If
            CheckSitePermissions(childSite)
            UpdateStatusLabel("Retrieving " & _reportName & " information for '" & IIf(childSite.Title.ToString <> "", childSite.Title, childSite.Url) & "'", currentBrowserRecord)
            WriteSiteHitsSummary(childSite)
            childSite.Dispose()
          Next
          subsites = Nothing
        End If
      End If
      ' The site is disposed whether or not it passed the validity check.
      site.Dispose()
    Catch ex As Exception
      ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDBBasedOnUsageData()", Err.Number & vbTab & Err.Description & vbTab & site.Url)
    End Try
  End Sub
  ''' <summary>
  ''' Sums the hit rows already stored in UsageSiteHitsTable for a site and every path below it,
  ''' deletes those rows and the matching UsageHitsTable rows, then writes one summary row to the
  ''' SiteUsageTempTable. The select must run before the deletes, or the totals would read empty
  ''' tables.
  ''' </summary>
  Private Sub WriteHitsSummaryFromIisLog(ByVal site As SPWeb)
    Try
      If Not (site Is Nothing) AndAlso (CommonFunctions2.IsValidUrl(site.Url, _includeHidden, False, Nothing)) Then
        Dim sqlCommandBuilder As New SqlCommandBuilder()
        Dim siteUsageDataTable As New DataTable()
        Dim siteUsageApapter As New SqlDataAdapter()
        Try
          ' Runs on its own connection to the application database, separate from the DbConnection
          ' used later for the temp-table insert.
          Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
            Dim SiteRelativeURL As String
            SiteRelativeURL = site.ServerRelativeUrl
            ' The subquery picks the latest rdate among matching rows and sums rdayhits only for
            ' that day. For example, /sites/a with rdate d1, ttotal 5, rdayhits 2 and /sites/a/b
            ' with later d2, ttotal 3, rdayhits 4 give Total Hits 8, Most Recent Day d2 and Most
            ' Recent Day Hits 4. The aggregate always returns one row, which is all nulls when
            ' nothing matches.
            Dim selectCommand As SqlCommand = New SqlCommand("Select  sum([ttotal]) as [Total Hits], max([rdate]) as [Most Recent Day], (select sum([rdayhits]) " & _
                                                             "FROM [UsageSiteHitsTable" & Common.TaskTableName & "] where rdate = (select MAX(rdate )from [UsageSiteHitsTable" & Common.TaskTableName & "] where (URL = @SiteUrl or URL like @SiteUrlPattern)  ) and (URL = @SiteUrl or URL like @SiteUrlPattern))as [Most Recent Day Hits] " & _
                                                             " from UsageSiteHitsTable" & Common.TaskTableName & " where (URL = @SiteUrl or URL like @SiteUrlPattern) ", connection)
            ' The path matches itself and rows below it, so "/sites/a" also takes in rows under
            ' "/sites/a/b", but not "/sites/ab".
            selectCommand.Parameters.AddWithValue("@SiteUrl", SiteRelativeURL)
            ' Trimming first avoids a doubled slash: "/sites/a/" becomes "/sites/a/%", and the
            ' root "/" becomes "/%", which matches every stored path.
            selectCommand.Parameters.AddWithValue("@SiteUrlPattern", SiteRelativeURL.TrimEnd("/"c) & "/%")
            Using selectCommand
              siteUsageApapter = New SqlDataAdapter(selectCommand)
              sqlCommandBuilder = New SqlCommandBuilder(siteUsageApapter)
              siteUsageApapter.Fill(siteUsageDataTable)
            End Using
            ' Because the pattern covers subsites, their rows are counted into this site's totals
            ' and removed here with it.
            Dim usagerowDeleteCommand As SqlCommand = New SqlCommand("Delete from UsageHitsTable" & Common.TaskTableName & " where (url = @SiteUrl or url like @SiteUrlPattern)  ", connection)
            usagerowDeleteCommand.Parameters.AddWithValue("@SiteUrl", SiteRelativeURL)
            usagerowDeleteCommand.Parameters.AddWithValue("@SiteUrlPattern", SiteRelativeURL.TrimEnd("/"c) & "/%")
            Using usagerowDeleteCommand
              usagerowDeleteCommand.ExecuteNonQuery()
            End Using
            Dim usagesiterowDeleteCommand As SqlCommand = New SqlCommand("Delete from UsageSiteHitsTable" & Common.TaskTableName & " where (url = @SiteUrl or url like @SiteUrlPattern)  ", connection)
            usagesiterowDeleteCommand.Parameters.AddWithValue("@SiteUrl", SiteRelativeURL)
            usagesiterowDeleteCommand.Parameters.AddWithValue("@SiteUrlPattern", SiteRelativeURL.TrimEnd("/"c) & "/%")
            Using usagesiterowDeleteCommand
              usagesiterowDeleteCommand.ExecuteNonQuery()
            End Using
          End Using
        Catch ex As Exception
          ' If the query or deletes fail, the error is logged and siteUsageDataTable stays empty,
          ' so the loop below writes no summary row.
          ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message + vbTab + site.Url)
        End Try
        siteUsageApapter = Nothing
        sqlCommandBuilder = Nothing
        If (siteUsageDataTable Is Nothing) Then
          Return
        End If
        Dim siteUsageRows As DataRowCollection = siteUsageDataTable.Rows
        Dim siteUsageTempDataTable As New DataTable()
        Dim siteUsageTempApapter As New SqlDataAdapter("SELECT * FROM  SiteUsageTempTable" + Common.TaskTableName + " WHERE 1=2", DbConnection)
        Dim sqlTempCommandBuilder As New SqlCommandBuilder(siteUsageTempApapter)
        siteUsageTempApapter.InsertCommand = sqlTempCommandBuilder.GetInsertCommand()
        siteUsageTempApapter.Fill(siteUsageTempDataTable)
        If _reportScope = 3 Then
          EntryCount = siteUsageRows.Count
        End If
        ' Makes sure the "Retrieving details" status is posted once per call, after the first
        ' summary row is saved.
        Dim blnOK As Boolean = False
        If Not siteUsageTempDataTable Is Nothing Then
          For Each siteUsageDataRow As DataRow In siteUsageRows
            Dim newsiteUsageRow As DataRow = siteUsageTempDataTable.NewRow()
            If (_reportScope = 3) Then
              UpdateStatusLabel("Retrieving " & _reportName & " information for '" & IIf(site.Title.ToString <> "", site.Title, site.Url) & "'", currentBrowserRecord)
            End If
            newsiteUsageRow("Web URL") = site.Url
            newsiteUsageRow("Web Title") = site.Title

            ' A null total means no rows matched: zeros and a null Recent Day are written, and
            ' NoHitsRecorded is set to True. NoHitsRecorded ends up reflecting the aggregate's
            ' single row.
            If siteUsageDataRow(0) IsNot DBNull.Value Then
              newsiteUsageRow("Total Hits") = siteUsageDataRow(0)
              ' Stored hit rows have no 31-day figure, so this path always writes null for it.
              newsiteUsageRow("Last 31 day hits") = DBNull.Value
              newsiteUsageRow("Recent Day") = siteUsageDataRow(1)
              newsiteUsageRow("Recent Day Hits") = siteUsageDataRow(2)
              NoHitsRecorded = False
            Else
              newsiteUsageRow("Total Hits") = 0
              newsiteUsageRow("Last 31 day hits") = DBNull.Value
              newsiteUsageRow("Recent Day") = DBNull.Value
              newsiteUsageRow("Recent Day Hits") = 0
              NoHitsRecorded = True
            End If

            siteUsageTempDataTable.Rows.Add(newsiteUsageRow)
            If Not newsiteUsageRow Is Nothing Then
              newsiteUsageRow = Nothing
            End If
            siteUsageTempApapter.Update(siteUsageTempDataTable)
            siteUsageTempDataTable.Rows.Clear()
            If (Not blnOK) Then
              UpdateStatusLabel("Retrieving details for '" + site.Title + "'", 0)
              blnOK = True
            End If
          Next siteUsageDataRow
        End If
        If Not siteUsageTempApapter Is Nothing Then
          siteUsageTempApapter = Nothing
        End If
        If Not siteUsageRows Is Nothing Then
          siteUsageRows = Nothing
        End If
        If Not siteUsageDataTable Is Nothing Then
          siteUsageDataTable = Nothing
        End If
      End If
      ' The site is disposed on the normal path even when it failed the validity check.
      If site IsNot Nothing Then site.Dispose()
    Catch ex As Exception
      ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog()", ex.Message + vbTab + site.Url)
    End Try
  End Sub

  Partial Private Class RegionalSettingsInfo
    ''' <summary>
    ''' Stays Nothing when the constructor gets no web. The properties read it without checking, so
    ''' they require a web at construction.
    ''' </summary>
    Private _regionalSettings As SPRegionalSettings

    Public Sub New(ByVal web As SPWeb)
      _regionalSettings = Nothing
      If web IsNot Nothing Then
        ' The settings object is read once here, and all the properties below format values from
        ' this one object.
        _regionalSettings = web.RegionalSettings
      End If
    End Sub

    Public ReadOnly Property LocaleName() As String
      Get
        Return GetLocale2(_regionalSettings.LocaleId)
      End Get
    End Property

    Public ReadOnly Property CalendarName() As String
      Get
        Return GetCalendarName(_regionalSettings.CalendarType)
      End Get
    End Property

    Public ReadOnly Property AlternateCalendarName() As String
      Get
        Return GetCalendarName(_regionalSettings.AlternateCalendarType)
      End Get
    End Property

    Public ReadOnly Property WorkDaysName() As String
      Get
        Return GetWorkDaysName(_regionalSettings.WorkDays)
      End Get
    End Property

    Public ReadOnly Property TimeZoneName() As String
      Get
        Return _regionalSettings.TimeZone.Description
      End Get
    End Property

    Public ReadOnly Property TimeFormat() As String
      Get
        ' IIf returns Object, so CStr is needed; Time24 True gives "24 hour" and False gives "12
        ' hour".
        Return CStr(IIf(_regionalSettings.Time24, "24 hour", "12 hour"))
      End Get
    End Property

    Public ReadOnly Property LocaleFormatName() As String
      Get
        Return GetFirstDayOfWeek()
      End Get
    End Property

    Public ReadOnly Property CollationName() As String
      Get
        Return GetFirstWeekOfYear2()
      End Get
    End Property

    Public ReadOnly Property WorkDayStartHour() As Object
      Get
        ' Start and end hours both go through GetWorkHour and are returned as Object, not as a
        ' typed value.
        Return GetWorkHour(_regionalSettings.WorkDayStartHour)
      End Get
    End Property

    Public ReadOnly Property WorkDayEndHour() As Object
      Get
        Return GetWorkHour(_regionalSettings.WorkDayEndHour)
      End Get
    End Property

    ''' <summary>
    ''' Maps the calendar-type numbers listed below to display names. Any other value, such as 2, 4,
    ''' 13 or 17, falls through the Select and returns "".
    ''' </summary>
    Private Function GetCalendarName(ByVal calendarType As Short) As String
      Dim calendarName As String = ""
      Try
        Select Case calendarType
          Case 0
            calendarName = "None"
          Case 1
            calendarName = "Gregorian"
          Case 3
            calendarName = "Japanese Emperor Era"
          Case 5
            calendarName = "Korean Tangun Era"
          Case 6
            calendarName = "Hijri"
          Case 7
            calendarName = "Buddhist"
          Case 8
            calendarName = "Hebrew Lunar"
          Case 9
            calendarName = "Gregorian Middle East French Calendar"
          Case 10
            calendarName = "Gregorian Arabic Calendar"
          Case 11
            calendarName = "Gregorian Transliterated English Calendar"
          Case 12
            calendarName = "Gregorian Transliterated French Calendar"
          Case 16
            calendarName = "Saka Era"
        End Select
      Catch ex As Exception
        ErrorLog.ActiveErrorLogWriter.WriteToLog("GetCalenderType", ex.Message)
      End Try
      Return calendarName
    End Function

    ''' <summary>
    ''' Three values get fixed labels, for example 62 gives "Monday to Friday". Every other value is
    ''' passed to GetWeeklyWorkDays2, and the result is converted with CStr. An exception is logged
    ''' and yields "".
    ''' </summary>
    Private Function GetWorkDaysName(ByVal days As Short) As String
      Dim workDays As String = ""
      Try
        If days = 127 Then
          workDays = "All days"
        ElseIf days = 63 Then
          workDays = "Monday to Saturday"
        ElseIf days = 62 Then
          workDays = "Monday to Friday"
        Else
          workDays = CStr(GetWeeklyWorkDays2(days))
        End If
      Catch ex As Exception
        ErrorLog.ActiveErrorLogWriter.WriteToLog("GetWorkDays()", ex.Message)
      End Try
      Return workDays
    End Function
  End Class

End Class
