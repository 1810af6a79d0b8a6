Public Class ReportFactory
    Public Shared Function CreateReportCategory(ByVal site As String, ByVal reportLevel As String, ByVal searchAccount As Integer, ByVal spSearchID As String,
                                     Optional ByVal reportName As String = "All", Optional ByVal duration As Integer = 15, Optional ByVal durationType As String = "Last N Days", Optional ByVal fromDate As String = "", Optional ByVal toDate As String = "", Optional ByVal logAnalyzerDeployed As Boolean = False, Optional ByVal runLogAnalyzer As Boolean = False,
                                     Optional ByVal logPath As String = "", Optional ByVal viewName As String = "Default", Optional ByVal listName As String = "", Optional ByVal siteName As String = "") As IPermissionReporter
        Dim iFromDate As DateTime = DateTime.MinValue
        Dim iToDate As DateTime = DateTime.MinValue
        ' An empty date string leaves DateTime.MinValue; a non-empty one is parsed with the
        ' current culture and throws if it is not a date.
        If fromDate <> "" Then
            iFromDate = DateTime.Parse(fromDate)
        End If
        If toDate <> "" Then
            iToDate = DateTime.Parse(toDate)
        End If
        ' Levels are matched in upper case or as display names; any other value returns Nothing,
        ' so callers must check the result.
        If reportLevel = "WEBAPPLICATION" Or reportLevel = "Web Application" Then
            Return New WebApplicationReportCategory2(site, reportLevel, searchAccount, spSearchID, duration, durationType, iFromDate, iToDate, logAnalyzerDeployed, runLogAnalyzer, logPath)
        ElseIf reportLevel = "SITE" Or reportLevel = "Site" Then
            ' The site reporter receives siteName (the users of the effective-permissions report),
            ' and only the list reporter receives reportName, viewName and listName.
            Return New SiteUsageReporter(site, reportLevel, searchAccount, spSearchID, duration, durationType, iFromDate, iToDate, logAnalyzerDeployed, runLogAnalyzer, logPath, siteName)
        ElseIf reportLevel = "LIST" Or reportLevel = "List" Then
            Return New AuditReportGenerator(site, reportLevel, searchAccount, spSearchID, reportName, duration, durationType, iFromDate, iToDate, logAnalyzerDeployed, runLogAnalyzer, logPath, viewName, listName, siteName)
        End If
        Return Nothing
    End Function
End Class
