' Maps a report category key and a report name to the fixed one-sentence description shown for
' that report. A single shared function does all the work with two nested Select Case blocks: the
' outer one picks the category from the key, and the inner one picks the report within that
' category. No state is read or written and no database or file is touched, so the function can be
' called at any time and in any order, and the same inputs yield the same string. Any pair it does
' not recognise yields an empty string rather than an error.
Imports Pelvera.Office.Application
Imports System.Data.SqlClient
Imports System.IO
Imports VssLic

Partial Public Class DataTableOperations

#Region "Report Configuration"

    ''' <summary>
    ''' Returns the description text for reportName inside the category named by reportKey, or an
    ''' empty string when either argument is not one of the literal values matched below. Both
    ''' arguments are compared as whole strings with no trimming, so " Site" or "Site Summary " with
    ''' stray spaces falls through to an empty result. An unknown category and an unknown report
    ''' both give "", so callers cannot tell the two cases apart from the return value alone and can
    ''' only treat "" as "no description available".
    ''' </summary>
    Public Shared Function GetReportDescription(ByVal reportKey As String, ByVal reportName As String) As String
        ' A Nothing key is compared like an empty string in Visual Basic, matches none of the
        ' listed categories and so reaches the final Case Else, returning "" instead of throwing.
        Select Case reportKey
            ' Each category accepts two spellings, the display form and the all-capitals form. A
            ' key in any other casing, such as "web application", matches neither and yields ""
            ' unless Option Compare Text is in effect for the project.
            Case "Web Application", "WEBAPPLICATION"
                ' Report names, unlike category keys, are listed in a single spelling only, so the
                ' name must match its display form exactly. For example, ("WEBAPPLICATION",
                ' "Content Databases") returns the content-database text, while ("WEBAPPLICATION",
                ' "CONTENT DATABASES") returns "" under binary comparison.
                Select Case reportName
                    Case "Web Application Summary"
                        Return "Displays web application information such as application pool name, content database, version etc."
                    Case "Site Collection Summary"
                        Return "Displays site collection information such as site collection URL, owner name, email etc."
                    Case "Site Collection Quotas and Locks"
                        Return "Displays information about the site collection storage settings and lock settings"
                    Case "Web Application Use Confirmation and Deletion"
                        Return "Displays information about the confirmation and deletion settings for unused web site collections"
                    Case "Self Service Site Management"
                        Return "Displays information about self service site creation settings for each web application"
                    Case "Web Application General Settings"
                        Return "Displays web application general settings information such as default time zone, default quota template, maximum number of alerts etc."
                    Case "Web Application E-Mail Settings"
                        Return "Displays information about the e-mail settings for the web application"
                    Case "Content Databases"
                        Return "Displays properties of the content databases in each web application"
                    Case "Data Retrieval Settings"
                        Return "Displays information about data retrieval settings such as data retrieval services, limit response size, data source timeout etc."
                    Case "Web Part Pages Security"
                        Return "Displays security information for web parts and web part pages in each web application"
                    Case "Web Application User Permissions"
                        Return "Displays user permissions defined for each web application"
                    Case "Page Visits"
                        Return "Displays information about all the pages that are visited in the web application"
                    Case "Site Collection Workflow Templates"
                        Return "Displays information about the workflow templates configured in each site collection"
                    Case "Site Collection Administrators"
                        Return "Displays information about the site collection administrators configured for the site collections"
                    Case "Web Application Features"
                        Return "Displays web application's activated features and its dependency details"
                    Case "Site Collection Features"
                        Return "Displays site collection's activated features and its dependency details"
                    Case "Blocked File Types"
                        Return "Displays the list of file types that cannot be uploaded or downloaded from sites in the Web application."
                    ' Returned exactly as written, including the trailing space inside the quotes.
                    ' Callers that compare or concatenate descriptions should not assume uniform
                    ' trailing punctuation or whitespace, since some entries end with a period and
                    ' others do not.
                    Case "Resource Throttling Settings"
                        Return "Retrieves all the Resource Throttling Settings configured in the Web Application "
                    ' The two SharePoint Designer entries differ only by the scope suffix after
                    ' the dash, so the full name including " - Web Application Level" or " - Site
                    ' Collection Level" is needed to pick one.
                    Case "SharePoint Designer Settings - Web Application Level"
                        Return "Displays the SharePoint Designer Settings configured in the Web Application"
                    Case "SharePoint Designer Settings - Site Collection Level"
                        Return "Displays the SharePoint Designer Settings configured in the Site Collection"
                    Case "Alternate Access Mappings"
                        Return "Displays the public URLs from Alternate Access Mappings Configured in the Web Application"
                    ' Distinct from the plain "Alternate Access Mappings" entry: the " - External
                    ' Resource" suffix selects text that refers to the external web application.
                    Case "Alternate Access Mappings - External Resource"
                        Return "Displays the public URLs from Alternate Access Mappings Configured in the external Web Application"
                    Case "Authentication Providers"
                        Return "Displays the Authentication Providers configured in the Web Application"
                    ' Farm-level reports are grouped under the Web Application key here, so asking
                    ' for "Farm Features" under any other key returns "".
                    Case "Farm Features"
                        Return "Displays farm activated features and its dependency details"
                    Case "Sandboxed Solutions"
                        Return "Displays the solution's resource usage and its status details"
                    Case "Managed Metadata Collection"
                        Return "Displays information about term store in the web application"
                    Case "Managed Paths"
                        Return "Displays the information about Managed paths in the web application"
                    ' Reached for any report name not listed for this category, including names
                    ' that belong to another category; for example, ("Web Application", "Site
                    ' Summary") returns "".
                    Case Else
                        Return ""
                End Select
            ' Site reports cover summary, usage and hit statistics, security and the audit group.
            ' The audit texts contain the literal placeholder 'N' for the day window, which this
            ' function returns unchanged rather than filling in with a number.
            Case "Site", "SITE"
                Select Case reportName
                    Case "Site Summary"
                        Return "Displays site summary information like author, created date, Number of sub-webs etc."
                    Case "Site Settings"
                        Return "Displays site settings information like time zone, theme, template etc."
                    Case "Site Security"
                        Return "Displays site security information like allow anonymous access, authentication mode etc."
                    Case "Page Hits"
                        Return "Displays the number of times a page has been visited in each site"
                    ' The "- Monthly Usage" variants are separate entries from their base reports,
                    ' and the 31-month span is part of the fixed text rather than computed from
                    ' any setting here.
                    Case "Page Hits - Monthly Usage"
                        Return "Displays the summary of total hits and month-wise hits performed on each page in each site for the last 31 months"
                    Case "Site Visitors"
                        Return "Displays the number of times a user has visited each site"
                    Case "Site Visitors - Monthly Usage"
                        Return "Displays the summary of total hits and month-wise hits performed by each user on each site for the last 31 months"
                    Case "Site Hits Summary"
                        Return "Displays the number of times a site has been visited."
                    Case "Site Hits Summary - Monthly Usage"
                        Return "Displays the summary of total hits and month-wise hits performed on each site for the last 31 months"
                    Case "Site Content Types"
                        Return "Displays all the site content types that are available in the site"
                    Case "Site Permission Levels"
                        Return "Displays information about all permission levels defined in each site"
                    Case "Content Alerts"
                        Return "Displays information about all the alerts created for notifying the changes"
                    Case "Site Permissions"
                        Return "Displays information about site permissions (groups and users) defined in each site"
                    Case "Invited Users - Feature Status"
                        Return "Displays information about users and groups assigned in each site and the Enterprise feature activation status"
                    Case "Content Alerts"
                        Return "Displays information about all the alerts created for notifying the changes"
                    Case "List Templates"
                        Return "Displays information about all the list templates available in the site"
                    Case "Site Templates"
                        Return "Displays information about all the site templates available in the site collection"
                    Case "Web Parts"
                        Return "Displays information all the web parts available in each site, user who created the web part etc."
                    Case "Web Pages"
                        Return "Displays information about all the web pages that are available in each site"
                    Case "Recycle Bin Summary"
                        Return "Displays recycle bin summary information like total number of items, last deleted date, total size of deleted item etc."
                    Case "Web Parts Utilization"
                        Return "Displays information about utilization (size, used web pages, etc) of all the web parts in the site's webpart gallery"
                    Case "Site Group Settings"
                        Return "Displays information about groups available in each site"
                    Case "Site Columns"
                        Return "Displays all the site columns that are available in the site"
                    ' Every audit entry in this category describes a window of 'N' days. For
                    ' example, ("SITE", "Audit Search") returns the search-queries sentence with
                    ' 'N' still in it, so no actual day count is part of the result.
                    Case "Audit Page Visits"
                        Return "Displays the web pages visited in each site in the last 'N' days"
                    Case "Audit Deleted Sites"
                        Return "Displays the deleted sites in the last 'N days"
                    Case "Audit Deleted Lists"
                        Return "Displays the deleted lists in each site in the last 'N' days"
                    Case "Audit Search"
                        Return "Displays the search queries and scope used in each site in the last 'N' days"
                    Case "Audit Group Member Changes"
                        Return "Displays the list of newly added/deleted members in a Group in the last 'N' days"
                    Case "Audit Group Created"
                        Return "Displays the groups created in each site in the last 'N' days"
                    Case "Audit Group Deleted"
                        Return "Displays the group deleted in each site in the last 'N' days"
                    Case "Audit Group Member Added"
                        Return "Displays the list of newly added members in a Group in the last 'N' days"
                    Case "Audit Group Member Deleted"
                        Return "Displays the list of deleted members from a Group in the last 'N' days"
                    Case "Audit Permissions Changed"
                        Return "Displays the permission changes performed in Groups/Users in each site in the last 'N' days"
                    Case "Audit Permission Inheritance Changed"
                        Return "Displays permissions inheritance changes in sites, lists, folders and items in each site in the last 'N' days"
                    Case "Audit Permission Level Added"
                        Return "Displays permission levels added or created details in each site in the last 'N' days"
                    Case "Audit Permission Level Modified"
                        Return "Displays permission levels modified in each site in the last 'N' days"
                    Case "Audit Permission Level Deleted"
                        Return "Displays permission levels that are deleted in each site in the last 'N' days"
                    ' "Site Features" here, and "Web Application Features", "Site Collection
                    ' Features" and "Farm Features" under the Web Application key, share
                    ' near-identical activated-features wording but are matched separately, so
                    ' each must be edited on its own.
                    Case "Site Features"
                        Return "Displays site activated features and its dependency details"
                    Case "Site User Logon"
                        Return "Displays logon users in a site."
                    Case "Site Activity"
                        Return "Displays the first and last activity performed on the SharePoint website"
                    Case "Site Usage Summary"
                        Return "Displays information about the number of sites, lists, list items, storage used by sites, number of visited users, total hits by users in each site"
                    Case "Regional Settings"
                        Return "Retrieves the Regional Settings such as locale, time zone, calendar format, and work week for the site"
                    Case "Site Workflows"
                        Return "Retrieves all the Workflows available in the SharePoint website"
                    Case "Audit Permission Level Changes"
                        Return "Displays permission levels changed in each site in the last 'N' days"
                    Case "Audit Permission Changes"
                        Return "Displays the permission changes performed in Groups/Users in each site in the last 'N' days"
                    Case "Audit Settings Changes"
                        Return "Displays information about the Audit Settings Changes in the site collection"
                    Case "Audit Log Trimming"
                        Return "Displays the audit events that are deleted from SharePoint Database in the last 'N' days"
                    ' Effective-permissions reports exist per scope. The sites version lives here,
                    ' and the lists and list-items versions live under the List key, so the key
                    ' must match the scope of the report name.
                    Case "Effective Permissions of sites"
                        Return "Displays the effective permissions of the given users/groups defined in each site"
                    Case "Site Collection Inventory"
                        Return "Displays the inventory information about the site collection"
                    Case "Site Inventory"
                        Return "Displays the inventory information about the site"
                    ' Unknown site report names end here with "", the same result as an unknown
                    ' category.
                    Case Else
                        Return ""
                End Select
            ' List reports, where several names are aliases that return the identical sentence;
            ' because each alias holds its own copy of the text, editing one alias changes nothing
            ' for the other.
            Case "List", "LIST"
                Select Case reportName
                    Case "List Summary"
                        Return "Displays summary information about the list such as size, number of users, number of columns, etc."
                    Case "List General Settings"
                        Return "Displays general settings information about the list such as versioning enabled, version limit, etc."
                    Case "List Views"
                        Return "Displays all the views available for the list"
                    Case "List Columns"
                        Return "Displays all the columns available in the list"
                    Case "File Types"
                        Return "Displays the file types available in the document library"
                    Case "List Permissions"
                        Return "Displays information about the permissions defined for the list"
                    Case "List Item Summary"
                        Return "Displays summary information about the list item such as created by, created date, etc."
                    Case "List Item Security"
                        Return "Displays information about the users and their permissions assigned to each list item"
                    ' "Newly Added Items" and "Added Items" map to the same text, as do the "Last
                    ' Modified"/"Modified" and "Last Deleted"/"Deleted" pairs below. Each alias
                    ' needs its own Case because matching is by exact string.
                    Case "Newly Added Items"
                        Return "Displays the list of items that are created in last 'N' days"
                    Case "Added Items"
                        Return "Displays the list of items that are created in last 'N' days"
                    Case "Last Modified Items"
                        Return "Displays the list of items that are modified in last 'N' days"
                    Case "Modified Items"
                        Return "Displays the list of items that are modified in last 'N' days"
                    Case "Last Deleted Items"
                        Return "Displays the list of items that are deleted in last 'N' days"
                    Case "Deleted Items"
                        Return "Displays the list of items that are deleted in last 'N' days"
                    ' One Case lists two names, so both the plain name and the "(Library only)"
                    ' form return the checked-out documents sentence.
                    Case "Checked Out Documents", "Checked Out Documents (Library only)"
                        Return "Displays the list of documents that are checked out in a library"
                    Case "Version History"
                        Return "Displays information about all the versions available for each file/item in list"
                    Case "List Hits"
                        Return "Displays the information about number of times a list has been visited in the last 'N' days"
                    Case "List Hits - Monthly Usage"
                        Return "Displays the summary of total hits and month-wise hits performed on each list for the last 31 months"
                    Case "List Visits"
                        Return "Displays information about the list items that are accessed in last 'N' days"
                    Case "List Workflow Settings"
                        Return "Displays information about workflow details in the list"
                    ' The general workflow-status entry lists every status in one sentence, while
                    ' each of the entries that follow names a single status; for example, "List
                    ' Workflow Status - Failed" returns text mentioning only 'Failed'.
                    Case "List Workflow Status"
                        Return "Displays workflow task details and the various workflow status are 'Canceled', 'Completed', 'Error', 'Occurred', 'Failed', 'In Progress' and 'Not Started' for each list item in the list"
                    Case "List Workflow Status - Completed"
                        Return "Displays workflow task details for each list item in the list, whose workflow status is 'Completed'"
                    Case "List Workflow Status - In Progress"
                        Return "Displays workflow task details for each list item in the list, whose workflow status is 'In Progress'"
                    Case "List Workflow Status - Not Started"
                        Return "Displays workflow task details for each list item in the list, whose workflow status is 'Not Started'"
                    Case "List Workflow Status - Failed"
                        Return "Displays workflow task details for each list item in the list, whose workflow status is 'Failed'"
                    Case "List Workflow Status - Error Occurred"
                        Return "Displays workflow task details for each list item in the list, whose workflow status is 'Error Occurred'"
                    Case "List Workflow Status - Canceled"
                        Return "Displays workflow task details for each list item in the list, whose workflow status is 'Canceled'"
                    Case "List Folders Security"
                        Return "Displays information about the Groups/Users and their permissions assigned to each folder and its sub-folders in the connected list."
                    ' List-level audit entries, like the site ones, carry the literal 'N' day
                    ' placeholder in their text.
                    Case "Audit Visited Items"
                        Return "Displays the list items visited in the last 'N' days"
                    Case "Audit Updated Items"
                        Return "Displays the list items added or modified in the last 'N' days"
                    Case "Audit Created Items"
                        Return "Displays the list items created in the last 'N' days"
                    Case "Audit Copied Items"
                        Return "Displays the list items that are copied to other another location in the last 'N' days"
                    Case "Audit Renamed Items"
                        Return "Displays the list items that are renamed in the last 'N' days"
                    Case "Audit Checked-In Items"
                        Return "Displays the list items checked-in in the last 'N' days"
                    Case "Audit Checked-Out Items"
                        Return "Displays the list items checked-out in the last 'N' days"
                    Case "Audit Deleted Items"
                        Return "Displays the list items deleted in the last 'N' days"
                    Case "Audit Restored Items"
                        Return "Displays the list of items that are restored from the Recycle Bin in the last 'N' days"
                    Case "Audit Profile Changed"
                        Return "Displays the changes details about the content types in the connected list in the last 'N' days"
                    Case "List Activity"
                        Return "Displays the first and last activity performed on the list."
                    Case "List Transaction"
                        Return "Displays all the transactions performed in the list for last 'N' days."
                    Case "List Item Metadata"
                        Return "Displays information about metadata of the list item"
                    Case "Audit Item Actions"
                        Return "Displays the list items created, deleted, updated in the last 'N' days"
                    Case "Audit Custom Events"
                        Return "Displays information about the custom events occurred in the list item including changes in workflow settings in the last 'N' days"
                    Case "Audit Updated Items"
                        Return "Displays the list items added or modified in the last 'N' days"
                    ' Scope is carried by the final words of the name: "lists" and "list items"
                    ' each select their own sentence, and the sites variant is found only under
                    ' the Site key.
                    Case "Effective Permissions of lists"
                        Return "Displays the effective permissions of the given users/groups for each list in the site"
                    Case "Effective Permissions of list items"
                        Return "Displays the effective permissions of the given users/groups for each item in the list"
                    Case "List Inventory"
                        Return "Displays the inventory information about the List"
                    Case "List Item Inventory"
                        Return "Displays the inventory information about the List Items"
                    ' Any list report name not matched above returns "", which also covers names
                    ' from the Site or Web Application categories such as "Site Summary".
                    Case Else
                        Return ""
                End Select
            ' A small category that reuses entries from the others. Each of its three names
            ' returns the same sentence as under its home category; for example, ("CONFIGURATION
            ' REPORTS", "Site Settings") gives the same text as ("SITE", "Site Settings").
            Case "Configuration Reports", "CONFIGURATION REPORTS"
                Select Case reportName
                    ' Texts here are duplicated rather than delegated, so editing the description
                    ' under the Web Application, Site or List key does not change the copy
                    ' returned for this category.
                    Case "Alternate Access Mappings"
                        Return "Displays the public URLs from Alternate Access Mappings Configured in the Web Application"
                    Case "Site Settings"
                        Return "Displays site settings information like time zone, theme, template etc."
                    Case "List General Settings"
                        Return "Displays general settings information about the list such as versioning enabled, version limit, etc."
                    Case Else
                        Return ""
                End Select
            ' Reached for a key that is empty, Nothing or not one of the eight listed spellings.
            ' In that case the report name is not examined at all.
            Case Else
                Return ""
        End Select
    End Function

#End Region
End Class
