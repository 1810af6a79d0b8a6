' Maps a report's display name to the key of the scope it reports on: web application, site or
' list. The partial class gets this as one shared function with no state, so callers can use it
' without an instance. Names the function doesn't know come back as an empty string rather than
' raising an error.
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports Pelvera.Win.SharePointServices
Imports System.Security.AccessControl
Imports System.Security
Imports System.Security.Cryptography
Imports Pelvera.Win.Office
Imports System.Web
Imports Pelvera.Win.SharePointServices.SharePointObjects
Imports System.Web.Mail
Imports System.Management
Imports Pelvera.Win.Win32Security
Imports Pelvera.Win.Security.PrinciplesManagement
Imports Pelvera.Win.farmAdmin
Imports Pelvera.Win.Service

Partial Public Class DataTableOperations

    ''' <summary>
    ''' Matching is done purely by the reportName text; no lookup or I/O is involved. For example,
    ''' "List Views" gives "LIST" and "Site Columns" gives "SITE".
    ''' </summary>
    Public Shared Function getReportkeyName(ByVal reportName As String) As String
        Select Case reportName
            ' A Select Case with a comma list matches if reportName equals any listed entry, and
            ' the first matching Case wins. Entries must agree in spacing, hyphens and wording, so
            ' "Managed Paths" matches here but "Managed Path" does not. This branch also covers
            ' farm-wide names such as "Farm Features" and "Alternate Access Mappings".
            Case "Web Application Summary", "Site Collection Summary", "Site Collection Quotas and Locks", "Web Application Use Confirmation and Deletion", "Web Application Use Confirmation and Deletion", "Self Service Site Management", "Web Application General Settings", "Web Application E-Mail Settings", "Content Databases", "Data Retrieval Settings", "Web Part Pages Security", "Web Application User Permissions", "Page Visits", "Site Collection Workflow Templates", "Site Collection Administrators", "Web Application Features", "Site Collection Features", "Blocked File Types", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "SharePoint Designer Settings - Site Collection Level", "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Authentication Providers", "Farm Features", "Sandboxed Solutions", "Managed Metadata Collection", "Managed Paths"
                Return "WEBAPPLICATION"
            ' "Audit" reports split by the object they audit: site-level events such as deleted
            ' sites or group changes fall here, while item-level audits fall in the list branch.
            Case "Site Summary", "Site Settings", "Site Security", "Page Hits", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "Site Visitors", "Site Hits Summary", "Site Content Types", "Site Permission Levels", "Site Permissions", "Invited Users - Feature Status", "Content Alerts", "List Templates", "Site Templates", "Web Parts", "Web Pages", "Web Parts Utilization", "Recycle Bin Summary", "Site Group Settings", "Site Columns", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Site Features", "Site User Logon", "Site Activity", "Site Usage Summary", "Regional Settings", "Site Workflows", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Change", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed", "Effective Permissions of sites", "Site Collection Inventory", "Site Inventory", "Audit Permission Changes"
                Return "SITE"

            ' The list scope covers lists, libraries and their items, including workflow status,
            ' checked-out documents and item audit reports.
            Case "List Summary", "List General Settings", "List Columns", "List Views", "File Types", "List Permissions", "List Item Summary", "List Item Security", "Checked Out Documents", "Checked Out Documents (Library only)", "Version History", "List Hits", "List Hits - Monthly Usage", "List Visits", "List Workflow Settings", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "List Folders Security", "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Newly Added Items", "Last Modified Items", "Last Deleted Items", "Added Items", "Modified Items", "Deleted Items", "List Activity", "List Transaction", "List Item Metadata", "Audit Item Actions", "Audit Custom Events", "List Workflow Status", "Effective Permissions of lists", "Effective Permissions of list items", "List Inventory", "List Item Inventory"

                Return "LIST"
        End Select
        ' Reached for Nothing, an empty name, or any name not listed above. Callers get an empty
        ' string, so they need to handle that value themselves.
        Return ""
    End Function
End Class
