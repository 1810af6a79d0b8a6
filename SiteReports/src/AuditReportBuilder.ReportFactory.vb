' Builds permission or audit report objects chosen by a scope string, and adds a delegate type and
' a change-kind enum to the partial AuditReportBuilder class. CreateReport turns optional date
' text into DateTime values, then passes the shared arguments to the constructor for that scope.
Imports Microsoft.SharePoint

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    Public Delegate Sub ListHitsDelegate(ByVal web As SPWeb)

    ''' <summary>
    ''' None is the first member, so an unset ChangeKind defaults to None.
    ''' </summary>
    Public Enum ChangeKind
        None
        Users
        Groups
        Roles
    End Enum

End Class

Public Class ReportFactory

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Empty date text leaves that date at DateTime.MinValue; other text goes through
    ''' DateTime.Parse, which throws if it can't be read.
    ''' </summary>
    Public Shared Function CreateReport(ByVal target As String, ByVal scope As String, ByVal count As Integer, by As String, Optional ByVal category As String = "All", Optional ByVal days As Integer = 15, Optional ByVal period As String = "Last N Days", Optional ByVal startDateText As String = "",
                                         Optional ByVal endDateText As String = "", Optional ByVal includeSubsites As Boolean = False, Optional ByVal includeInherited As Boolean = False, Optional ByVal filter As String = "",
                                         Optional viewName As String = "Default",
                                         Optional listName As String = "", Optional siteName As String = "") As IPermissionReporter
        Dim endDate As DateTime
        Dim startDate As DateTime = DateTime.MinValue
        endDate = DateTime.MinValue
        If startDateText <> "" Then
            startDate = DateTime.Parse(startDateText)
        End If
        If endDateText <> "" Then
            endDate = DateTime.Parse(endDateText)
        End If

        ' Only these exact spellings match, so "site" falls through to Nothing.
        If scope = "WEBAPPLICATION" Or scope = "Web Application" Then
            ' The category, view, list and site names are not passed here.
            Return New WebApplicationReport(target, scope, count, by, days, period, startDate, endDate, includeSubsites, includeInherited, filter)
        ElseIf scope = "SITE" Or scope = "Site" Then
            ' Category, view and list names are dropped; the site name is kept.
            Return New SiteReportGenerator(target, scope, count, by, days, period, startDate, endDate, includeSubsites, includeInherited, filter, siteName)
        ElseIf scope = "LIST" Or scope = "List" Then
            Return New AuditReportBuilder(target, scope, count, by, category, days, period, startDate, endDate, includeSubsites, includeInherited, filter, viewName, listName, siteName)
        Else
            ' Callers must handle Nothing for any scope not matched above.
            Return Nothing
        End If

    End Function

End Class
