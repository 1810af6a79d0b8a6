' Builds a catalog of SQL Server column definitions for the report tables that hold site data,
' keyed by table name. SiteTablesAndQueries fills a new Hashtable on every call. Each entry maps a
' table name to the comma-separated column list that goes between the parentheses of a table
' definition. Because the function is Private Shared, only code inside DataTableOperations can
' call it, and it needs no instance. If an Add fails, the error goes to the shared error log, and
' the entries added before the failure are still returned instead of an exception.
Imports System.Data.SqlClient

Imports Pelvera.Office.Application.Logging

Partial Public Class DataTableOperations

#Region "Functions"
#Region "Table and Query"

    ''' <summary>
    ''' This function is part of table definitions, which can be used to create or get
    ''' defined tables for the SharePoint categories.
    ''' </summary>
    Private Shared Function SiteTablesAndQueries() As Hashtable
        ' A new Hashtable is built per call, so a caller may change the returned map without
        ' affecting later calls. It uses the default comparer, so keys match by exact,
        ' case-sensitive string equality, and enumerating it does not follow the order of the Add
        ' calls.
        Dim _SiteTablesAndQueries As New Hashtable
        ' Hashtable.Add throws ArgumentException when a key is already present. A repeated table
        ' name in this list therefore skips every later Add and jumps to the Catch, so each key
        ' must stay unique.
        Try
            ' Each value holds only columns in SQL Server syntax, with no CREATE keyword or table
            ' name, so the reader must wrap it, as in CREATE TABLE [PageHitsMonthlyUsage] (value).
            ' Names are bracketed because they contain spaces, slashes and parentheses. The three
            ' monthly usage tables use nvarchar(max) for their text instead of a fixed length.
            _SiteTablesAndQueries.Add("PageHitsMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[Last Accessed Date] Datetime,[TotalHits] integer")
            ' Holds one hit total per web, with no page, user or date column, unlike the monthly
            ' tables on either side of it.
            _SiteTablesAndQueries.Add("SiteHitsSummaryMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[TotalHits] integer")
            _SiteTablesAndQueries.Add("SiteVisitorsMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[UserName] nvarchar(max),[Last Accessed Date] datetime,[TotalHits] integer")
            ' Most tables below follow this pattern: nVarchar(2500) for URLs and descriptions, and
            ' nVarchar(255) for titles and names. SQL Server rejects a string longer than its
            ' column's declared length under its default settings, so the widths limit what can be
            ' stored.
            _SiteTablesAndQueries.Add("SiteSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Author] nVarchar(255), [Created Date] DateTime, [Last Item Modified Date] DateTime,[Web Size (in MB)] Float,[Cumulative Size (in MB)] Float,[Number of sub-webs] Int, [Number of Users] Int, [Number of Groups] Int, [Number of Lists] Int, [Number of Alerts] Int, [Number of Content Types] Int, [Number of Site Columns] Int")
            ' Yes/no settings are stored as text, and nVarchar(5) is just wide enough for the word
            ' False.
            _SiteTablesAndQueries.Add("SiteSettingsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Description] nVarchar(2500), [Time Zone] nVarchar(2500), [Theme] nVarchar(255), [Template] nVarchar(255), [Quick Launch Enabled] nVarchar(5), [Tree View Enabled] nVarchar(5), [RSS Enabled] nVarchar(5),[Master Page Reference Enabled] nVarchar(250),[Master Page URL] nVarchar(250)")
            _SiteTablesAndQueries.Add("SiteSecurityTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Allow Anonymous Access] nVarchar(5), [Anonymous State] nVarchar(255), [Allow Unsafe Updates] nVarchar(5), [Authentication Mode] nVarchar(255), [Has External Security Provider] nVarchar(5), [Inherits Role Assignments] nVarchar(5), [Inherits Role Definitions] nVarchar(5), [Request Access Enabled] nVarchar(5), [Request Access E-Mail] nVarchar(255)")
            ' The four hit tables from here through SiteHitsSummaryTable all end with the same
            ' four columns: [Total Hits], [Last 31 day hits], [Recent Day] and [Recent Day Hits].
            ' Only the leading identifying columns differ between them.
            _SiteTablesAndQueries.Add("PageHitsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [File URL] nVarchar(2500), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            _SiteTablesAndQueries.Add("SiteVisitorsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [User] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            ' SiteUsageTempTable and SiteHitsSummaryTable have identical column lists, but they
            ' are separate strings, so editing one leaves the other unchanged.
            _SiteTablesAndQueries.Add("SiteUsageTempTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            _SiteTablesAndQueries.Add("SiteHitsSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            ' [Version] is int here and in SiteColumnsTable, but it is nVarchar(10) in
            ' SiteFeaturesTable. A value written to it must match the type of the specific table.
            _SiteTablesAndQueries.Add("SiteContentTypesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Content Type] nVarchar(255), [Description] nVarchar(2500), [Group] nVarchar(255), [Document Template] nVarchar(255), [Document Template URL] nVarchar(255), [Read Only] nVarchar(5), [Column References] nVarchar(2500), [Version] int")
            _SiteTablesAndQueries.Add("SiteFeaturesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Feature Name] nVarchar(255), [Feature Folder Name] nVarchar(255), [Description] nVarchar(2500), [Action Dependency Feature] nVarchar(255), [Hidden] nVarchar(5), [Version] nVarchar(10)")
            _SiteTablesAndQueries.Add("SitePermissionLevelsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Permission Level] nVarchar(255), [Description] nVarchar(2500), [Permissions] nVarchar(2500)")
            ' [Unique] and [Unique Ancestor] are varchar, not nVarchar, so they hold non-Unicode
            ' text.
            _SiteTablesAndQueries.Add("SitePermissionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[Unique] varchar(10),[Unique Ancestor] varchar(255), [Groups/Users] nVarchar(255), [Account Type] nVarchar(20), [Description] nVarchar(2500), [Group Owner] nVarchar(255), [Permission Levels] nVarchar(2500), [Members] nVarchar(2500)")
            ' [id] is an identity column seeded at 1 with step 1, so SQL Server fills it. Inserts
            ' must leave it out of their column list unless IDENTITY_INSERT is on. In a new table
            ' the first row gets 1, the next 2, and so on.
            _SiteTablesAndQueries.Add("ListOfURL", " [id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)")
            ' This table and the next use names without spaces. [URL] here is nVarchar(255), much
            ' narrower than the 2500 used for [Web URL] in most other tables.
            _SiteTablesAndQueries.Add("UsageHitsTable", "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer,[Last31DayHits] integer")
            ' [ttotal], [rdate] and [rdayhits] have the same types, in the same order, as
            ' [TotalHits], [RecentDate] and [RecentDayHits] in UsageHitsTable above.
            _SiteTablesAndQueries.Add("UsersTotalHitsTable", "[URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer")
            _SiteTablesAndQueries.Add("InvitedUsersFeatureStatusTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Account Display Name] nVarchar(255), [Account Name] nVarchar(255), [Account Type] nVarchar(20), [Permission Levels] nVarchar(2500), [Enterprise Site Collection Features] nVarchar(5), [Enterprise Site Features] nVarchar(5)")
            ' This table uses widths not found elsewhere: 455 for titles, types and names, and
            ' 1500 for [Email Recipient]. [Alert Time] is DateTime, while [Alert Day] is text.
            _SiteTablesAndQueries.Add("SiteAlertsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(455),[List URL] nVarchar(2500), [Alert Title] nVarchar(455), [Alert Type] nVarchar(455), [Alert Frequency] nVarchar (255),[Alert Filter] nVarchar(2500),[Alert Day] nVarchar(250),[Alert Time] DateTime,[Owner] nVarchar(455),[Set for] nVarchar(255),[List Name] nVarchar(455),[Item Name] nVarchar(455),[Email Recipient] nVarchar(1500),[Alert Status] nVarchar(255)")
            _SiteTablesAndQueries.Add("ListTemplatesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Template] nVarchar(255), [Internal Name] nVarchar(255), [Description] nVarchar(2500), [Document Template] nVarchar(255), [Type] nVarchar(255), [Base Type] nVarchar(255), [Category Type] nVarchar(255), [On Quick Launch] nVarchar(5), [Is Custom Template] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteTemplatesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Category] nVarchar(255), [Template Title] nVarchar(255), [Description] nVarchar(2500), [Template Name] nVarchar(255), [ID] Int")
            _SiteTablesAndQueries.Add("WebPartsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Web Part Title] nVarchar(255), [Web Part Name] nVarchar(255), [Parent Folder] nVarchar(2500), [Author] nVarchar(255), [Created Date] DateTime, [Last Modified By] nVarchar(255), [Last Modified Date] DateTime, [Size (in KB)] Float")
            _SiteTablesAndQueries.Add("WebPagesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Web Page Title] nVarchar(255), [Web Page URL] nVarchar(2500), [Author] nVarchar(255), [Created On] DateTime, [Last Modified] DateTime, [Page Size (in KB)] Float, [Total Size (in KB)] Float, [Web Part Title] nVarchar(2500)")
            _SiteTablesAndQueries.Add("RecycleBinSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Number of Items] Int, [Last Item Deleted Date] DateTime, [Last Item Deleted By] nVarchar(255), [Total Size (in MB)] Float")
            _SiteTablesAndQueries.Add("WebPartsUtilizationTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Web Part Title] nVarchar(255), [Web Part Name] nVarchar(255),[Size (in KB)] Float, [Web Page Title] nVarchar(255), [Web Page Url] nVarchar(2500)")
            _SiteTablesAndQueries.Add("SiteGroupsandUsersTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Group Name] nVarchar(255), [Inherits Permission] nVarchar(10), [View Membership] nVarchar(20), [Edit Membership] nVarchar(20), [Join/Leave Group] nVarchar(5), [Auto Accept] nVarchar(5), [Permission Levels] nVarchar(2500)")
            _SiteTablesAndQueries.Add("SiteColumnsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Column Name] nVarchar(255), [Type Internal Name] nVarchar(255), [Type Display Name] nVarchar(255), [Group] nVarchar(255), [Description] nVarchar(2500), [Required] nVarchar(255), [Default Value] nVarchar(100), [Push Changes To Lists] nVarchar(5), [ReadOnly Field] nVarchar(5), [Used In Web Content Types] nVarchar(5), [Version] int")
            ' Every audit table from here through SiteAuditPermissionLevelChangedTable starts with
            ' the web columns and ends with [Occurred] DateTime followed by [Performed By]. Only
            ' the event-specific columns in between differ.
            _SiteTablesAndQueries.Add("SiteAuditPageVisitsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Page URL] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditDeletedSitesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Deleted Site] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditDeletedListsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Deleted List] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditSearchTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Query] nVarchar(2500), [Search Scope] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditGroupCreatedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditGroupDeletedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Group ID] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditGroupMemberAddedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [User Name] nVarchar(255),[Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditGroupMemberDeletedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [User Name] nVarchar(255),[Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditGroupMemberChangesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Action Performed] nVarchar(255), [User Name] nVarchar(255),[Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditPermissionInheritanceChangedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Event Name] nVarchar(255),[URL] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditPermissionsChangedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Groups/Users] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditPermissionLevelAddedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Permission Level] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' nVarchar(4000) is the largest fixed length SQL Server accepts for nVarchar. Anything
            ' wider would have to become nvarchar(max).
            _SiteTablesAndQueries.Add("SiteAuditPermissionLevelModifiedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Permission Level] nVarchar(255),[Base Permissions] nVarchar(4000), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _SiteTablesAndQueries.Add("SiteAuditPermissionLevelDeletedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Permission Level ID] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' [Web Title], [Permission Level] and [Performed By] are non-Unicode varchar, while
            ' the other text columns in this table are nVarchar.
            _SiteTablesAndQueries.Add("SiteAuditPermissionLevelChangedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[Event] nVarchar(255), [Audit Location] nVarchar(255), [Permission Level ID] nVarchar(255), [Permission Level] Varchar(255),[Old Base Permissions] nVarchar(4000),[New Base Permissions] nVarchar(4000),[Occurred] DateTime,[Performed By] Varchar(255)")

            'SiteActivityTable

            _SiteTablesAndQueries.Add("SiteActivityTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(1250),[First Activity Date] DateTime,[First Activity - User Name] nVarchar(1250),[First Activity - Transaction] nVarchar(1250), [Last Activity Date] DateTime, [Last Activity - User Name] nVarchar(1250), [Last Activity - Transaction] nVarchar(1250)")

            'SiteUsageTable
            _SiteTablesAndQueries.Add("SiteUsageTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(1250), [Created Date] DateTime,[Modified Date] DateTime, [Number of sub-webs] Int,[Number of lists] Int , [Number of list items] Int, [Storage (MB)] Float,[Number of visited users] nVarchar(255), [User] nVarchar(255), [User Hits] Int, [Total Hits] Int,[Total Page Views] Int")

            'Audit report
            _SiteTablesAndQueries.Add("SiteAuditSettingsChangedTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(2500), [Occurred] DateTime, [Old Settings] nVarchar(2500), [New Settings] nVarchar(2500), [Performed By] nVarchar(255),[Performed By ID] nVarchar(500)")
            ' Unlike the audit tables above, this one has no [Web URL] or [Web Title]. The
            ' location is held in [Audit URL], and [Occurred] is the first column instead of one
            ' of the last.
            _SiteTablesAndQueries.Add("SiteAuditPermissionsChangesTable", "[Occurred] DateTime,[Audit URL] nVarchar(2500), [Event] nVarchar(255),[Group/Users ID] nVarchar(255), [Groups/Users] nVarchar(255),[Old Permission] nVarchar(500),[New Permission] nVarchar(500),[Changes in Permission] nVarchar(255), [Performed By] nVarchar(255)")


            'Site Report Settings regional table
            _SiteTablesAndQueries.Add("SiteRegionalSettingsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Locale] nVarchar(50), [Time Zone]  nVarchar(50), [Calendar]  nVarchar(50), [Alternate Calendar]  nVarchar(50), [Work Days]  nVarchar(50), [First Day of Week]  nVarchar(25), [First Week of Year] nVarchar(50), [Start Time] nVarchar(20), [End Time] nVarchar(20), [Time Format] nVarchar(20)")

            'Site Report Effective permissions
            _SiteTablesAndQueries.Add("SiteEffectivePermissionsTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(2500),[User/Group] nVarchar(2500),  [Account Type] nVarchar(2500),[Permission inherited from] nVarchar(2500),  [Permission levels] nVarchar(2500),[Description] nVarchar(2500)")

            'Site inventory report
            _SiteTablesAndQueries.Add("SiteCollectionInventoryTable", "[Site Title] nVarchar(2500),[Site URL] nVarchar(2500),[Created Date] DateTime,[Modified Date] DateTime,[Description] nVarchar(2500),[Number of sub-webs] Int,[Cumulative size (MB)] nVarchar(2500),[Number of site groups] Int,[Group Name] nVarchar(2500),[Group Members] nVarchar(2500),[Number of lists] Int,[Number of Content types] Int,[UI version] Float ")
            ' Both inventory tables identify rows by [Site Title] and [Site URL] instead of the
            ' [Web URL] and [Web Title] pair. The collection table stores [Cumulative size (MB)]
            ' as nVarchar text and [UI version] as Float, while this one adds [Number of columns]
            ' and the permission columns.
            _SiteTablesAndQueries.Add("SiteInventoryTable", "[Site Title] nVarchar(2500),[Site URL] nVarchar(2500),[Created Date] DateTime,[Modified Date] DateTime,[Description] nVarchar(2500),[Number of columns] Int,[Number of sub-webs] Int,[Number of lists] Int,[Number of groups] Int,[Number of Content types] Int,[Permission Type] nVarchar(2500),[Permission Level] nVarchar(2500),[Groups/Users] nVarchar(2500) ")

        Catch ex As Exception
            ' Err.Description from the VB runtime gives the message of the exception just caught.
            ' The log entry names the class and the method, nothing is rethrown, and execution
            ' falls through to the Return.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "SiteTablesAndQueries()", Err.Description)
        End Try

        ' Callers look up a definition by its exact key. A name that is absent, including one
        ' never added because an earlier Add failed, comes back as Nothing from the Hashtable
        ' indexer rather than raising an exception.
        Return _SiteTablesAndQueries
    End Function

#End Region

#End Region
End Class
