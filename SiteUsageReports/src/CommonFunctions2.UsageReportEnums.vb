''' <summary>
''' The kind of usage data that SiteHitsCollector reads (its category): page hits keyed by Page
''' URL, or visitors keyed by User (module type 1 in SiteReports' copy of CommonFunctions2).
''' </summary>
Public Enum UsageReportCategory As Integer
    Page = 0
    User = 1
End Enum

''' <summary>
''' The report scope that SiteHitsCollector receives (its setting). Scope 3, one list or page
''' library, is the date-wise pages report: it keeps a fixed monthly table and only the rows
''' under its own URL (SiteReports' copy tests reportScope = 3).
''' </summary>
Public Enum UsageReportSettings As Integer
    DatewisePagesReport = 3
End Enum

Partial Public Class CommonFunctions2
    ' SiteReports' name for GetUserById, called by the writers compiled from SiteReports.
    Public Shared Function GetUserByID2(ByRef sysUserInfoColl As SPUserCollection, ByRef ID As String) As String
        Return GetUserById(sysUserInfoColl, ID)
    End Function
End Class
