Public Class ReportFactory
    Public Shared Function CreateReportCategory(ByVal databaseName As String, ByVal reportLevel As String, ByVal reportScope As Integer, ByVal reportUrl As String,
                                     Optional ByVal listTemplateFilter As String = "All", Optional ByVal reportDays As Integer = 15, Optional ByVal dateRangeOption As String = "Last N Days", Optional ByVal fromDate As String = "", Optional ByVal toDate As String = "", Optional ByVal isScheduledTask As Boolean = False, Optional ByVal isRunNow As Boolean = False,
                                     Optional ByVal taskName As String = "", Optional ByVal viewName As String = "Default", Optional ByVal metadataFormat As String = "", Optional ByVal siteName As String = "") As IPermissionReporter
        Dim startDate As DateTime = DateTime.MinValue
        Dim endDate As DateTime = DateTime.MinValue
        ' An empty date string leaves DateTime.MinValue; a non-empty one is parsed with the
        ' current culture and throws if it is not a date.
        If fromDate <> "" Then
            startDate = DateTime.Parse(fromDate)
        End If
        If toDate <> "" Then
            endDate = DateTime.Parse(toDate)
        End If
        ' Levels are matched in upper case or as display names; any other value returns Nothing,
        ' so callers must check the result.
        If reportLevel = "WEBAPPLICATION" Or reportLevel = "Web Application" Then
            Return New WebApplicationReportCategory2(databaseName, reportLevel, reportScope, reportUrl, reportDays, dateRangeOption, startDate, endDate, isScheduledTask, isRunNow, taskName)
        ElseIf reportLevel = "SITE" Or reportLevel = "Site" Then
            ' The site reporter receives siteName (the users of the effective-permissions report),
            ' and only the list reporter receives listTemplateFilter, viewName and metadataFormat.
            Return New SiteUsageReporter(databaseName, reportLevel, reportScope, reportUrl, reportDays, dateRangeOption, startDate, endDate, isScheduledTask, isRunNow, taskName, siteName)
        ElseIf reportLevel = "LIST" Or reportLevel = "List" Then
            Return New AuditReportGenerator(databaseName, reportLevel, reportScope, reportUrl, listTemplateFilter, reportDays, dateRangeOption, startDate, endDate, isScheduledTask, isRunNow, taskName, viewName, metadataFormat, siteName)
        End If
        Return Nothing
    End Function
End Class
