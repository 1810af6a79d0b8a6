' Turns a report scope key and a report title into the name of the table that holds that report's
' data. GetTableName is the only member: an outer Select Case chooses the scope (web application,
' site or list), and an inner Select Case maps the exact title to a fixed table name. It keeps no
' state and needs no order of calls, so it can be called at any time. An unknown scope or title
' gives back an empty string rather than raising an error, so callers have to check for that
' value.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.IO
Imports System.Data.OleDb
Imports System.Management
Imports System.Runtime.InteropServices
Imports Pelvera.Office.Application


Partial Public Class DataTableOperations

#Region "Helper Methods"
#Region "DT Naming"
    ''' <summary>
    ''' The function has no As clause, so its declared result type is Object even though every
    ''' branch returns a String. Callers get a String held as Object. Example: GetTableName("Site",
    ''' "Site Columns") returns "SiteColumnsTable".
    ''' </summary>
    Public Shared Function GetTableName(ByVal reportKey As String, ByVal reportName As String)

        ' The scope is matched first, and each scope has its own list of titles, so a title only
        ' resolves together with the right key. For example, ("List", "Web Parts") returns the
        ' empty string because "Web Parts" is listed only under Site. A Nothing key compares like
        ' an empty string in Visual Basic string comparison, so it matches no Case and falls
        ' through to the empty result.
        Select Case reportKey
            ' Each scope accepts two key spellings, a spaced display form and a compact upper-case
            ' form, and both lead to the same set of titles.
            Case "Web Application", "WEBAPPLICATION"
                ' Titles must match the listed text exactly, including spaces and hyphens. A title
                ' with extra whitespace, such as "Page Visits " with a trailing space, matches
                ' nothing and returns the empty string.
                Select Case reportName
                    Case "Web Application Summary"
                        Return "WebApplicationSummaryTable"
                    Case "Site Collection Summary"
                        Return "WebApplicationSiteCollectionSummaryTable"
                    Case "Site Collection Quotas and Locks"
                        Return "WebApplicationSiteCollectionQuotaAndLocksTable"
                    Case "Web Application Use Confirmation and Deletion"
                        Return "WebApplicationUseConfirmationAndDeletionTable"
                    Case "Self Service Site Management"
                        Return "WebApplicationSelfServiceSiteManagementTable"
                    Case "Web Application General Settings"
                        Return "WebApplicationGeneralSettingsTable"
                    Case "Web Application E-Mail Settings"
                        Return "WebApplicationEmailSettingsTable"
                    Case "Content Databases"
                        Return "WebApplicationContentDatabaseTable"
                    Case "Data Retrieval Settings"
                        Return "WebApplicationDataRetrievalSettingsTable"
                    Case "Web Part Pages Security"
                        Return "WebApplicationWebPartPagesSecurityTable"
                    Case "Web Application User Permissions"
                        Return "WebApplicationUserPermissionsTable"
                    Case "Page Visits"
                        Return "WebApplicationPageVisitsTable"
                    Case "Site Collection Workflow Templates"
                        Return "WebApplicationSiteCollectionWorkflowTemplatesTable"
                    Case "Site Collection Administrators"
                        Return "WebApplicationSiteCollectionAdministratorsTable"
                    Case "Web Application Features"
                        Return "WebApplicationFeaturesTable"
                    Case "Site Collection Features"
                        Return "WebApplicationSiteCollectionFeaturesTable"
                    Case "Blocked File Types"
                        Return "WebApplicationBlockedFileTypesTable"
                    Case "Resource Throttling Settings"
                        Return "WebApplicationResourceThrottlingSettingsTable"
                    ' From here through Managed Metadata Collection the returned names drop the
                    ' WebApplication prefix used above, so a table name cannot be rebuilt by
                    ' gluing the scope to the title. For example, "Farm Features" gives
                    ' "FarmFeaturesTable".
                    Case "SharePoint Designer Settings - Web Application Level"
                        Return "SPDSettingsTableWebApplicationLevel"
                    Case "SharePoint Designer Settings - Site Collection Level"
                        Return "SPDSettingsTableSiteCollectionLevel"
                    Case "Alternate Access Mappings"
                        Return "AlternateAccessMappingsTable"
                    Case "Alternate Access Mappings - External Resource"
                        Return "AlternateAccessExternalResourceTable"
                    Case "Authentication Providers"
                        Return "AuthenticationProvidersTable"
                    ' Farm Features is reachable only through the Web Application key. Asking for
                    ' it with the Site or List key returns the empty string.
                    Case "Farm Features"
                        Return "FarmFeaturesTable"
                    Case "Sandboxed Solutions"
                        Return "SandBoxedSolutionsTable"
                    Case "Managed Metadata Collection"
                        Return "ManagedMetadataTable"
                    Case "Managed Paths"
                        Return "WebApplicationManagedPathTable"
                    ' An unknown title in a known scope returns the same empty string as an
                    ' unknown scope. The result alone therefore does not show which of the two
                    ' inputs failed to match.
                    Case Else
                        Return ""
                End Select

            Case "Site", "SITE"
                Select Case reportName
                    Case "Site Summary"
                        Return "SiteSummaryTable"
                    Case "Site Settings"
                        Return "SiteSettingsTable"
                    Case "Site Security"
                        Return "SiteSecurityTable"
                    Case "Page Hits"
                        Return "PageHitsTable"
                    ' The monthly usage variants return names without the Table suffix. For
                    ' example, "Page Hits - Monthly Usage" gives "PageHitsMonthlyUsage", while
                    ' "Page Hits" gives "PageHitsTable". Anything that compares against these
                    ' names must use them exactly as written here.
                    Case "Page Hits - Monthly Usage"
                        Return "PageHitsMonthlyUsage"
                    Case "Site Visitors - Monthly Usage"
                        Return "SiteVisitorsMonthlyUsage"
                    Case "Site Hits Summary - Monthly Usage"
                        Return "SiteHitsSummaryMonthlyUsage"
                    Case "Site Visitors"
                        Return "SiteVisitorsTable"
                    Case "Site Hits Summary"
                        Return "SiteHitsSummaryTable"
                    Case "Site Content Types"
                        Return "SiteContentTypesTable"
                    Case "Site Permission Levels"
                        Return "SitePermissionLevelsTable"
                    Case "Site Permissions"
                        Return "SitePermissionsTable"
                    Case "Invited Users - Feature Status"
                        Return "InvitedUsersFeatureStatusTable"
                    ' Some titles map to names that differ from their wording, such as "Content
                    ' Alerts" to "SiteAlertsTable" and "Site Group Settings" to
                    ' "SiteGroupsandUsersTable". When looking a table up, search by the returned
                    ' name rather than by the title.
                    Case "Content Alerts"
                        Return "SiteAlertsTable"
                    Case "List Templates"
                        Return "ListTemplatesTable"
                    Case "Site Templates"
                        Return "SiteTemplatesTable"
                    Case "Web Parts"
                        Return "WebPartsTable"
                    Case "Web Pages"
                        Return "WebPagesTable"
                    Case "Web Parts Utilization"
                        Return "WebPartsUtilizationTable"
                    Case "Recycle Bin Summary"
                        Return "RecycleBinSummaryTable"
                    Case "Site Group Settings"
                        Return "SiteGroupsandUsersTable"
                    Case "Site Columns"
                        Return "SiteColumnsTable"
                    ' The audit titles in this scope each return a SiteAudit-prefixed name, both
                    ' in this run and in the later audit entries further down the block.
                    Case "Audit Page Visits"
                        Return "SiteAuditPageVisitsTable"
                    Case "Audit Deleted Sites"
                        Return "SiteAuditDeletedSitesTable"
                    Case "Audit Deleted Lists"
                        Return "SiteAuditDeletedListsTable"
                    Case "Audit Search"
                        Return "SiteAuditSearchTable"
                    Case "Audit Group Created"
                        Return "SiteAuditGroupCreatedTable"
                    Case "Audit Group Deleted"
                        Return "SiteAuditGroupDeletedTable"
                    Case "Audit Group Member Added"
                        Return "SiteAuditGroupMemberAddedTable"
                    Case "Audit Group Member Deleted"
                        Return "SiteAuditGroupMemberDeletedTable"
                    Case "Audit Group Member Changes"
                        Return "SiteAuditGroupMemberChangesTable"
                    Case "Audit Permissions Changed"
                        Return "SiteAuditPermissionsChangedTable"
                    Case "Audit Permission Inheritance Changed"
                        Return "SiteAuditPermissionInheritanceChangedTable"
                    Case "Audit Permission Level Added"
                        Return "SiteAuditPermissionLevelAddedTable"
                    Case "Audit Permission Level Modified"
                        Return "SiteAuditPermissionLevelModifiedTable"
                    Case "Audit Permission Level Deleted"
                        Return "SiteAuditPermissionLevelDeletedTable"
                    Case "Site Features"
                        Return "SiteFeaturesTable"
                    Case "Site User Logon"
                        Return "SiteLogonUsersTable"
                    Case "Site Activity"
                        Return "SiteActivityTable"
                    Case "Regional Settings"
                        Return "SiteRegionalSettingsTable"
                    Case "Site Workflows"
                        Return "SiteWorkflowStatusTable"
                    ' These two titles are separate from the Added, Modified, Deleted and
                    ' Permissions Changed audit entries above and resolve to their own names. Note
                    ' the different endings: "Changed" for permission levels and "Changes" for
                    ' permissions.
                    Case "Audit Permission Level Changes"
                        Return "SiteAuditPermissionLevelChangedTable"
                    Case "Audit Permission Changes"
                        Return "SiteAuditPermissionsChangesTable"
                    Case "Audit Settings Changes"
                        Return "SiteAuditSettingsChangedTable"
                    Case "Audit Log Trimming"
                        Return "SiteAuditLogTrimmingTable"
                    Case "Site Usage Summary"
                        Return "SiteUsageTable"
                    ' Each scope has its own effective-permissions title with its own lowercase
                    ' wording, so "Effective Permissions of sites" resolves only under the Site
                    ' key.
                    Case "Effective Permissions of sites"
                        Return "SiteEffectivePermissionsTable"
                    Case "Site Collection Inventory"
                        Return "SiteCollectionInventoryTable"
                    Case "Site Inventory"
                        Return "SiteInventoryTable"
                    ' An unmatched Site title returns the empty string, the same as the other
                    ' scopes.
                    Case Else
                        Return ""
                End Select
            ' Under the List key, some returned names carry a SiteLevel prefix or no scope prefix
            ' at all, so the table name does not always reflect the key it was requested with.
            Case "List", "LIST"
                Select Case reportName
                    Case "List Summary"
                        Return "ListSummaryTable"
                    Case "List General Settings"
                        Return "ListGeneralSettingsTable"
                    Case "List Columns"
                        Return "ListColumnsTable"
                    Case "List Views"
                        Return "ListViewsTable"
                    Case "File Types"
                        Return "ListFileTypesTable"
                    Case "List Permissions"
                        Return "ListPermissionsTable"
                    Case "List Item Summary"
                        Return "ListItemsSummaryTable"
                    Case "List Item Security"
                        Return "ListItemsSecurityTable"
                    ' The plain and the library-only checked-out titles both resolve to
                    ' ListCheckedOutDocumentsTable, so the two reports share one table name.
                    Case "Checked Out Documents", "Checked Out Documents (Library only)"
                        Return "ListCheckedOutDocumentsTable"
                    Case "Version History"
                        Return "ListVersionHistoryTable"
                    Case "List Hits"
                        Return "ListHitsTable"
                    Case "List Hits - Monthly Usage"
                        Return "ListHitsMonthlyUsage"
                    Case "List Visits"
                        Return "ListVisitsTable"
                    Case "List Workflow Settings"
                        Return "ListWorkflowTable"
                    Case "List Workflow Status"
                        Return "ListWorkflowStatusTable"
                    ' Every status-filtered workflow title returns the same table as the
                    ' unfiltered List Workflow Status report. The status filter is not carried
                    ' into the returned name, so any narrowing by status has to rely on the title
                    ' the caller still holds.
                    Case "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                        Return "ListWorkflowStatusTable"
                    Case "List Folders Security"
                        Return "ListFoldersSecurityTable"
                    Case "Audit Visited Items"
                        Return "ListAuditVisitedItemsTable"
                    Case "Audit Updated Items"
                        Return "ListAuditUpdatedItemsTable"
                    Case "Audit Created Items"
                        Return "ListAuditCreatedItemsTable"
                    Case "Audit Copied Items"
                        Return "ListAuditCopiedItemsTable"
                    Case "Audit Renamed Items"
                        Return "ListAuditRenamedItemsTable"
                    Case "Audit Checked-In Items"
                        Return "ListAuditCheckedInItemsTable"
                    Case "Audit Checked-Out Items"
                        Return "ListAuditCheckedOutItemsTable"
                    Case "Audit Deleted Items"
                        Return "ListAuditDeletedItemsTable"
                    Case "Audit Restored Items"
                        Return "ListAuditRestoredItemsTable"
                    ' The name returned for this title does not follow its wording. When tracing
                    ' this report, search for ListAuditContentTypesAddedTable rather than for the
                    ' title.
                    Case "Audit Profile Changed"
                        Return "ListAuditContentTypesAddedTable"
                    ' These three titles sit under the List key but return SiteLevel-prefixed
                    ' names, while the shorter Added, Modified and Deleted Items titles below
                    ' return unprefixed names. For example, "Newly Added Items" gives
                    ' "SiteLevelNewlyAddedItemsTable" and "Added Items" gives "AddedItemsTable".
                    Case "Newly Added Items"
                        Return "SiteLevelNewlyAddedItemsTable"
                    Case "Last Modified Items"
                        Return "SiteLevelModifiedItemsTable"
                    Case "Last Deleted Items"
                        Return "SiteLevelDeletedItemsTable"
                    Case "Added Items"
                        Return "AddedItemsTable"
                    Case "Modified Items"
                        Return "ModifiedItemsTable"
                    Case "Deleted Items"
                        Return "DeletedItemsTable"
                    Case "List Activity"
                        Return "ListActivityTable"
                    Case "List Transaction"
                        Return "ListTransactionTable"
                    ' The returned name uses the word Metadata Collection instead of the title's
                    ' Item Metadata, so the title cannot be turned into the name by removing
                    ' spaces.
                    Case "List Item Metadata"
                        Return "ListMetadataCollectionTable"
                    Case "Audit Item Actions"
                        Return "ListAuditItemsActionsTable"
                    Case "Audit Updated Items"
                        Return "ListAuditUpdatedItemsTable"
                    Case "Audit Custom Events"
                        Return "ListAuditCustomEventsTable"
                    ' The list and list-item effective-permission titles differ only in their
                    ' final words but use different prefixes. Lists give
                    ' "ListEffectivePermissionsTable", while list items give
                    ' "ItemEffectivePermissionsTable", which has no List prefix.
                    Case "Effective Permissions of lists"
                        Return "ListEffectivePermissionsTable"
                    Case "Effective Permissions of list items"
                        Return "ItemEffectivePermissionsTable"
                    Case "List Inventory"
                        Return "ListInventoryTable"
                    Case "List Item Inventory"
                        Return "ListItemInventoryTable"
                    ' An unmatched List title returns the empty string, just like an unknown title
                    ' in the other two scopes.
                    Case Else
                        Return ""
                End Select
            ' Any key other than the two spellings of the three scopes, including an empty or
            ' Nothing key, returns the empty string without reportName ever being examined.
            Case Else
                Return ""
        End Select
    End Function
#End Region
#End Region
End Class
