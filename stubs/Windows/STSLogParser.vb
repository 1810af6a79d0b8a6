' Stands in for the SharePoint usage log parser (STSLogParser.LogParser). It reads the usage log
' files (*.log, in the W3C extended format that IISLog.LogScriptingClass reads: date, time,
' cs-uri-stem, cs-username) from the folder that the environment variable SPFR_USAGE_LOG_DIR
' names, by default <common application data>/SharePoint/UsageLogs, and returns the usage of the
' pages under a web's URL (requests with sc-status below 400) as SharePoint keeps it: the daily
' data of the last 31 days (from the rollover date, today - 30 days, on) and the monthly data of
' the months before.
Namespace STSLogParser

    Public Class LogParser
        ''' <summary>The usage category whose rows are keyed by user; any other is keyed by page.</summary>
        Public Const UserCategory As Integer = 1

        Public Shared ReadOnly Property UsageLogFolder As String
            Get
                Dim folder As String = Environment.GetEnvironmentVariable("SPFR_USAGE_LOG_DIR")
                If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SharePoint", "UsageLogs")
                Return folder
            End Get
        End Property

        ''' <summary>
        ''' Usage of the pages under webUrl. Columns: Web URL, Page URL (or User for the user
        ''' category), Last Accessed Date (MM-dd-yyyy), then for "Old" Total Hits and Month1 to
        ''' Month31 (Month1 the rollover month, each next one a month earlier; hits before the
        ''' rollover date), else day1 to day31 (day1 the key's last access, each next one a day
        ''' earlier; hits from the rollover date on).
        ''' </summary>
        Public Function GetUsageData(ByVal category As Integer, ByVal period As String, ByVal webUrl As String) As DataTable
            Dim isMonthly As Boolean = String.Equals(period, "Old", StringComparison.OrdinalIgnoreCase)
            Dim keyColumn As String = If(category = UserCategory, "User", "Page URL")
            Dim rollOver As Date = Date.Today.AddDays(-30)
            Dim web As New Uri(webUrl)
            Dim webPath As String = web.AbsolutePath.TrimEnd("/"c)
            Dim hitsByKey As New Dictionary(Of String, Dictionary(Of Date, Integer))(StringComparer.OrdinalIgnoreCase)

            If Directory.Exists(UsageLogFolder) Then
                Dim reader As New IISLog.LogScriptingClass()
                reader.OpenLogFile(UsageLogFolder, IISLog.IOMode.ForReading, "W3SVC", 0, "W3C Extended Log File Format")
                reader.ReadLogRecord()
                Do Until reader.AtEndOfLog
                    Dim stem As String = reader.URIStem
                    Dim hitTime As Object = reader.DateTime
                    Dim status As Object = reader.ProtocolStatus
                    If stem IsNot Nothing AndAlso hitTime IsNot Nothing AndAlso (status Is Nothing OrElse CInt(status) < 400) AndAlso (stem.Equals(webPath, StringComparison.OrdinalIgnoreCase) OrElse stem.StartsWith(webPath & "/", StringComparison.OrdinalIgnoreCase)) Then
                        Dim key As String = If(category = UserCategory, reader.UserName, web.GetLeftPart(UriPartial.Authority) & stem)
                        Dim day As Date = CDate(hitTime).Date
                        If key IsNot Nothing AndAlso (day < rollOver) = isMonthly AndAlso day <= Date.Today Then
                            If Not hitsByKey.ContainsKey(key) Then hitsByKey(key) = New Dictionary(Of Date, Integer)()
                            Dim hits As Dictionary(Of Date, Integer) = hitsByKey(key)
                            hits(day) = If(hits.ContainsKey(day), hits(day), 0) + 1
                        End If
                    End If
                    reader.ReadLogRecord()
                Loop
                reader.CloseLogFiles(IISLog.IOMode.ForReading)
            End If

            Dim usage As New DataTable("UsageData")
            usage.Columns.Add("Web URL", GetType(String))
            usage.Columns.Add(keyColumn, GetType(String))
            usage.Columns.Add("Last Accessed Date", GetType(String))
            If isMonthly Then usage.Columns.Add("Total Hits", GetType(Integer))
            For index As Integer = 1 To 31
                usage.Columns.Add(If(isMonthly, "Month", "day") & index, GetType(Integer))
            Next
            For Each pair In hitsByKey.OrderBy(Function(p) p.Key, StringComparer.OrdinalIgnoreCase)
                Dim lastAccess As Date = If(isMonthly, rollOver, pair.Value.Keys.Max())
                Dim row As DataRow = usage.NewRow()
                row("Web URL") = webUrl
                row(keyColumn) = pair.Key
                row("Last Accessed Date") = lastAccess.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)
                For index As Integer = 1 To 31
                    row(If(isMonthly, "Month", "day") & index) = 0
                Next
                For Each hit In pair.Value
                    ' Monthly: months back from the rollover month; daily: days back from the last access.
                    Dim index As Integer = If(isMonthly, (rollOver.Year - hit.Key.Year) * 12 + rollOver.Month - hit.Key.Month, (lastAccess - hit.Key).Days) + 1
                    If index <= 31 Then
                        Dim column As String = If(isMonthly, "Month", "day") & index
                        row(column) = CInt(row(column)) + hit.Value
                    End If
                Next
                If isMonthly Then row("Total Hits") = Enumerable.Range(1, 31).Sum(Function(i) CInt(row("Month" & i)))
                usage.Rows.Add(row)
            Next
            Return usage
        End Function
    End Class

End Namespace
