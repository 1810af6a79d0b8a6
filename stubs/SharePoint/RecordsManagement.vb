' Stands in for SharePoint's audit log trimming report callout (Microsoft.Office.Policy.dll,
' Microsoft.Office.RecordsManagement.Reporting): the document library URL where the audit log trimming
' report of a site collection is stored, kept as the site's AuditReportStorageLocation attribute in the
' farm kept in memory and saved with it (see Farm.vb).

Namespace Microsoft.Office.RecordsManagement.Reporting

    Public NotInheritable Class AuditLogTrimmingReportCallout

        Public Shared Sub SetAuditReportStorageLocation(site As SPSite, url As String)
            site.E.SetAttributeValue("AuditReportStorageLocation", url)
            Save()
        End Sub

        Public Shared Function GetAuditReportStorageLocationUrl(site As SPSite) As String
            Return site.E.S("AuditReportStorageLocation")
        End Function

    End Class

End Namespace
