Namespace Global.Microsoft.Office.RecordsManagement.Reporting

    ''' <summary>
    ''' Stands in for SharePoint's AuditLogTrimmingReportCallout (Microsoft.Office.Policy.dll),
    ''' which the audit settings page calls: the document library URL where the audit log trimming
    ''' report of a site collection is stored, kept a site collection for the program's run.
    ''' </summary>
    Public NotInheritable Class AuditLogTrimmingReportCallout
        Private Shared ReadOnly s_Locations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub SetAuditReportStorageLocation(ByVal site As Microsoft.SharePoint.SPSite, ByVal url As String)
            s_Locations(site.Url) = url
        End Sub

        Public Shared Function GetAuditReportStorageLocationUrl(ByVal site As Microsoft.SharePoint.SPSite) As String
            Dim url As String = ""
            s_Locations.TryGetValue(site.Url, url)
            Return url
        End Function
    End Class

End Namespace
