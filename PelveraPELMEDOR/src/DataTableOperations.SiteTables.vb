' Builds lookup tables that map a table name to the column-definition text for that table, written
' in SQL Server syntax as bracketed column names with types such as nVarchar(2500), Int, DateTime
' and nvarchar(max). Each builder creates a new Hashtable, adds every name and column list inside
' one Try block, and returns the table. If an Add fails, the error is written through
' ErrorLog.ActiveErrorLogWriter and the entries added so far are still returned. The web
' application builder is compiled only under a conditional symbol, so in a normal build the
' site-level builder is the only function in this part of the class.
Imports Pelvera.Office.Application.Logging

Partial Public Class DataTableOperations
    ' Another copy of WebApplicationTablesAndQueries; the one built is in DataTableOperations.ListAndWebAppTables.vb.
#If DUPLICATE_COPY Then
    ''' <summary>
    ''' Shared and Private, with no parameters, and it exists in the build only when the
    ''' DUPLICATE_COPY compilation constant is defined. Because partial class parts merge into one
    ''' type, defining that constant while another part of DataTableOperations declares a function
    ''' with this name and signature would stop the class from compiling. Its keys are web
    ''' application and site collection table names, and its values are the column lists for those
    ''' tables.
    ''' </summary>
    Private Shared Function WebApplicationTablesAndQueries() As Hashtable
        ' The variable's name speaks of site collections, but it holds every web application table
        ' in this function. It is created before the Try block, so the Return below always hands
        ' back an object and never Nothing, even when an Add fails.
        Dim SiteCollectionTablesAndQueries As New Hashtable
        ' A single Try wraps every Add, so the first exception ends all further adding.
        ' Hashtable.Add throws when a key is already present. If a key such as
        ' "WebApplicationFeaturesTable" were added twice, the second call would jump to the Catch,
        ' and every table listed after it would be missing from the result.
        Try
            ''------------------------------------------------WebApplicationTablesAndQueries----------Start----------------------
            'Web Application Level Summary Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSummaryTable", "[Web Application] varchar(255), [Version] Int, [Host Name] Varchar(255), [Port Number] Int, [Zone] Varchar(10), [Allow Anonymous] Varchar(5), [Authentication Mode] Varchar(255), [Authentication Provider] Varchar(10), [Use Secure Sockets Layer] Varchar(5), [Application Pool Name] Varchar(255), [Application Pool Status] Varchar(255), [Identity Type] Varchar(255), [User Name] Varchar(255), [Number of Content Databases] Int, [Content Databases] nVarchar(2500)")
            'Web Application Site Collection Summary Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSiteCollectionSummaryTable", "[Web Application] Varchar(255), [Site Collection URL] nVarchar(2500), [Created Date] DateTime, [Last Item Modified Date] DateTime, [Last Content Modified Date] DateTime, [Last Security Modified Date] DateTime, [Primary Owner Name] Varchar(255), [Primary Owner Display Name] Varchar(255), [Primary Owner E-Mail] Varchar(255), [Secondary Owner Name] Varchar(255), [Secondary Owner Display Name] Varchar(255), [Secondary Owner E-Mail] Varchar(255), [Number of sub-webs] Int, [Number of Users] Int, [Number of Groups] Int, [Number of Alerts] Int, [Automatically Trim the Audit Log] varchar(5), [Audit Log Trimming Retention Period] int, [Content Database Name] nVarchar(2500)")
            'Web Application Site Collection Quota and Locks Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSiteCollectionQuotaAndLocksTable", "[Web Application] Varchar(255), [Site URL] nVarchar(2500), [Owner Login Name] Varchar(255), [Quota Template] Varchar(255), [Storage Maximum Level (in MB)] Float, [Current Storage Used (in MB)] Float, [Storage Warning Level (in MB)] Float, [Read Locked] Varchar(5), [Write Locked] Varchar(5)")
            'Web Application Use Confirmation And Deletion Table
            SiteCollectionTablesAndQueries.Add("WebApplicationUseConfirmationAndDeletionTable", "[Web Application] Varchar(255), [Send Unused Site Collection E-Mail Notification] Varchar(5), [Send Notifications After (in days)] Int, [Unconfirmed Site Collection Deletion Enabled] Varchar(5), [Number of Notifications Before Deletion] Int")
            'Web Application Self-Service Site Creation Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSelfServiceSiteManagementTable", "[Web Application] Varchar(255), [Self Service Site Creation Enabled] Varchar(5), [Require Secondary Contact] Varchar(5)")
            'Web Application General Settings Table
            SiteCollectionTablesAndQueries.Add("WebApplicationGeneralSettingsTable", "[Web Application] Varchar(255), [Default Time Zone] nVarchar(2500), [Default Quota Template] Varchar(255), [Presence Enabled] Varchar(5), [Maximum Upload Size (in MB)] Float, [Alerts Enabled] Varchar(5), [Alerts Limited] Varchar(5), [Maximum Alerts] Int, [RSS Feeds Enabled] Varchar(5), [Blog API Enabled] Varchar(5), [Blog API Authentication Enabled] Varchar(5), [Security Validation Enabled] Varchar(5), [Security Validation Expires] Varchar(5), [Security Validation Timeout (in mins)] Int, [Send Login Credentials By E-Mail] Varchar(5), [Event Handlers Enabled] Varchar(5), [Delete Log Entries] Varchar(5), [Log Retention Period (in days)] Int, [Recycle Bin Enabled] Varchar(5), [Recycle Bin Cleanup Enabled] Varchar(5), [Recycle Bin Retention Period (in days)] Int, [Second Stage Recycle Bin Quota (in percentage)] Int")
            'Web Application Email Settings Table
            SiteCollectionTablesAndQueries.Add("WebApplicationEmailSettingsTable", "[Web Application] Varchar(255), [From Address] Varchar(255), [Reply To Address] Varchar(255), [Outbound SMTP Server] Varchar(255)")
            'Web Application Content Database Table
            SiteCollectionTablesAndQueries.Add("WebApplicationContentDatabaseTable", "[Web Application] Varchar(255), [Database Name] Varchar(255), [Database Status] Varchar(25), [Database Server] Varchar(255),[Exists In Farm] Varchar(10),[Attached To Farm] Varchar(10),[Current Number of Sites] Int, [Site Level Warning] Int, [Maximum Number of Sites] Int, [Disk Size Required For Backup (in MB)] Float")
            'Web Application Data Retrieval Settings Table
            SiteCollectionTablesAndQueries.Add("WebApplicationDataRetrievalSettingsTable", "[Web Application] Varchar(255), [Inherit Central Administration Application Settings] Varchar(5), [Data Retrieval Services] nVarchar(2500), [Limit Response Size (in KB)] Float, [Data Source Time-out (in secs)] Int, [Services Enabled] Varchar(5), [Update Support Enabled] Varchar(5)")
            'Web Application Web Part Pages Security Table
            SiteCollectionTablesAndQueries.Add("WebApplicationWebPartPagesSecurityTable", "[Web Application] Varchar(255), [Allow Web Parts To Communicate] Varchar(5), [Allow Access To Web Part Catalog] Varchar(5), [Allow Contributors To Edit Scriptable Web Parts] Varchar(5)")
            'Web Application User Permissions Table
            SiteCollectionTablesAndQueries.Add("WebApplicationUserPermissionsTable", "[Web Application] Varchar(255), [User Permissions] nVarchar(2500)")
            ''------------------------------------------------WebApplicationTablesAndQueries----------End----------------------
            ''------------------------------------------------Page Hits----------start----------------------
            'Page Visits Table
            SiteCollectionTablesAndQueries.Add("WebApplicationPageVisitsTable", "[Front-end Web Server] Varchar(700), [Web Application] Varchar(255), [Site URL] nVarchar(2500), [Page URL] nVarchar(2500), [User] Varchar(255), [Client IP Address] Varchar(255), [Visited Date] DateTime")
            ''------------------------------------------------Page Hits----------end----------------------
            'Web Application Site Collection Workflow Templates Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSiteCollectionWorkflowTemplatesTable", "[Web Application] Varchar(255), [Site URL] nVarchar(2500), [Workflow Template Name] Varchar(255), [Description] nVarchar(2500), [Associations] Int,[In Progress] Int")
            'Web Application Site Collection Administrators Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSiteCollectionAdministratorsTable", "[Web Application] Varchar(255), [Site Collection URL] nVarchar(2500), [Created Date] DateTime, [Admin Type] Varchar(10), [Admin Name] Varchar(255), [Admin Login Name] Varchar(255), [Admin E-Mail] Varchar(255)")
            'Web Application Feature Table
            SiteCollectionTablesAndQueries.Add("WebApplicationFeaturesTable", "[Web Application] Varchar(255), [Feature Name] Varchar(255), [Feature Folder Name] Varchar(255), [Description] nVarchar(2500), [Action Dependency Feature] Varchar(255), [Hidden] Varchar(5),[Scope] nVarchar (255),[Version] nVarchar(10)")
            'Web Application Site Collection Features Table
            SiteCollectionTablesAndQueries.Add("WebApplicationSiteCollectionFeaturesTable", "[Web Application] Varchar(255), [Site URL] nVarchar(2500), [Feature Name] Varchar(255), [Feature Folder Name] Varchar(255), [Description] nVarchar(2500), [Action Dependency Feature] Varchar(255), [Hidden] Varchar(5),[Scope] nVarchar (255),[Version] nVarchar(10)")
            'Web Application Blocked File Types Table
            SiteCollectionTablesAndQueries.Add("WebApplicationBlockedFileTypesTable", "[Web Application] nVarchar(500), [Blocked File Types] nVarchar(50)")
            'Web Application Resource Throttling Settings Table
            SiteCollectionTablesAndQueries.Add("WebApplicationResourceThrottlingSettingsTable", "[Web Application] nVarchar(255), [List View Threshold] int , [Object Model Override] nVarchar(10) , [List View Threshold for Auditors and Administrators] int , [List View Lookup Threshold] int , [Daily Time Window for Large Queries] nVarchar(15), [Daily Unthrottled Operations Hour] int,[Daily Unthrottled Operations Minute] int, [Daily Unthrottled Operations Duration] int, [Maximum Unique Permissions Per List] int, [Change Log Retention Period] int")
            'Web Application SPD Settings Table
            SiteCollectionTablesAndQueries.Add("SPDSettingTableWebApplicationLevel", "[Web Application] nVarchar(500), [Allow SharePoint Designer to be used in this Web Application] nVarchar(5) , [Allow Site Collection Administrators to Detach Pages from the Site Template] nVarchar(5) , [Allow Site Collection Administrators to Customize Master Pages and Layout Pages] nVarchar(5), [Allow Site Collection Administrators to see the URL Structure of their Web Site] nVarchar(5)")
            ' The site collection level SPD table uses the key spelling "SPDSettingsTable..." with
            ' an s, while the web application entry above uses "SPDSettingTable...". Lookups must
            ' use each spelling exactly. Its flag columns are nVarchar(10) and its URL columns
            ' nVarchar(500), which differ from the nVarchar(5) flags in the web application table.
            SiteCollectionTablesAndQueries.Add("SPDSettingsTableSiteCollectionLevel", "[Web Application] nVarchar(500), [Site Collection URL] nVarchar(500), [Allow Site Owners and Designers to use SharePoint Designer in this Site Collection] nVarchar(10),[Allow Site Owners and Designers to Detach Pages from the Site Definition] nVarchar(10), [Allow Site Owners and Designers to Customize Master Pages and Layout Pages] nVarchar(10), [Allow Site Owners and Designers to See the Hidden URL structure of their Web Site] nVarchar(10)")
            'SharePoint WEb Application Managed Path Summary
            SiteCollectionTablesAndQueries.Add("WebApplicationManagedPathTable", "[Web Application] Varchar(255), [Number of Managed Paths] Int, [Managed Path Name] Varchar(255), [Managed Path Type] Varchar(255)")
        Catch ex As Exception
            ' The exception is not rethrown; only a log line is written. It carries the class
            ' name, the function name as a literal, and Err.Description, which Visual Basic fills
            ' with the caught exception's message when a Catch runs. Callers get no signal of a
            ' failure apart from entries that are missing from the returned table.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "WebApplicationTablesAndQueries()", Err.Description)
        End Try

        ' After a failure this may be a partly filled table. It holds exactly the entries whose
        ' Add calls ran before the exception.
        Return SiteCollectionTablesAndQueries
    End Function
#End If

    ''' <summary>
    ''' Builds the site-level catalogue: each key is a site report or audit table name, and each
    ''' value is the comma-separated column list for that table. It takes no arguments and builds a
    ''' fresh Hashtable on every call, so a caller that changes the returned table does not affect
    ''' other callers. Any failure while adding is logged, and whatever was added up to that point
    ''' is returned.
    ''' </summary>
    Private Shared Function SiteTablesAndQueries() As Hashtable
        ' Hashtable is non-generic, so values come back typed as Object and must be converted to
        ' String by the caller. Key lookup uses the default comparer, which is exact and
        ' case-sensitive. Enumerating the table does not follow the order of the Add calls below,
        ' so code must not depend on tables coming out in listing order.
        Dim SiteTablesAndQueriesList As New Hashtable
        ' Every Add sits in this one Try. A repeated key makes Add throw, which skips all the
        ' entries listed after it. For example, a second "SiteUsageTable" entry would leave
        ' "SiteSummaryTable" and everything below it out of the returned table.
        Try
            'Site Usage Table
            SiteTablesAndQueriesList.Add("SiteUsageTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(1250), [Created Date] DateTime,[Modified Date] DateTime, [Number of sub-webs] Int,[Number of lists] Int , [Number of list items] Int, [Storage (MB)] Float,[Number of visited users] nVarchar(255), [User] nVarchar(255), [User Hits] Int, [Total Hits] Int,[Total Page Views] Int")
            'Site Summary Table
            SiteTablesAndQueriesList.Add("SiteSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Author] nVarchar(255), [Created Date] DateTime, [Last Item Modified Date] DateTime,[Web Size (in MB)] Float,[Cumulative Size (in MB)] Float,[Number of sub-webs] Int, [Number of Users] Int, [Number of Groups] Int, [Number of Lists] Int, [Number of Alerts] Int, [Number of Content Types] Int, [Number of Site Columns] Int")
            'Site Settings Table
            SiteTablesAndQueriesList.Add("SiteSettingsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Description] nVarchar(2500), [Time Zone] nVarchar(2500), [Theme] nVarchar(255), [Template] nVarchar(255), [Quick Launch Enabled] nVarchar(5), [Tree View Enabled] nVarchar(5), [RSS Enabled] nVarchar(5), [Master Page Reference Enabled] nVarchar(250),[Master Page URL] nVarchar(250)")
            'Site Security Table
            SiteTablesAndQueriesList.Add("SiteSecurityTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Allow Anonymous Access] nVarchar(5), [Anonymous State] nVarchar(255), [Allow Unsafe Updates] nVarchar(5), [Authentication Mode] nVarchar(255), [Has External Security Provider] nVarchar(5), [Inherits Role Assignments] nVarchar(5), [Inherits Role Definitions] nVarchar(5), [Request Access Enabled] nVarchar(5), [Request Access E-Mail] nVarchar(255)")
            'Page Hits and Site Visitors Tables
            SiteTablesAndQueriesList.Add("PageHitsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [File URL] nVarchar(2500), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            ' The visitors table uses the same hit-count columns as PageHitsTable: Total Hits,
            ' Last 31 day hits, Recent Day and Recent Day Hits. It keys its rows by [User] where
            ' PageHitsTable uses [File URL], so the two can be filled from the same hit figures,
            ' per page or per user.
            SiteTablesAndQueriesList.Add("SiteVisitorsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [User] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            ' The column list here is identical, column for column, to SiteHitsSummaryTable below.
            ' Rows from one can therefore be inserted into the other without mapping columns.
            SiteTablesAndQueriesList.Add("SiteUsageTempTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            ' The monthly usage tables use nvarchar(max) for text and name the count [TotalHits]
            ' with no space. Queries written against the 31-day tables, which use [Total Hits],
            ' will not match these column names.
            SiteTablesAndQueriesList.Add("PageHitsMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[Last Accessed Date] Datetime,[TotalHits] integer")
            ' Holds only one total per site: URL, title and TotalHits, with no per-day columns.
            ' This gives it the smallest schema of the three monthly usage tables.
            SiteTablesAndQueriesList.Add("SiteHitsSummaryMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[TotalHits] integer")
            ' The per-user monthly table names its user column [UserName], not the [User] used in
            ' SiteVisitorsTable. It also records a [Last Accessed Date] for each user.
            SiteTablesAndQueriesList.Add("SiteVisitorsMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[UserName] nvarchar(max),[Last Accessed Date] datetime,[TotalHits] integer")
            'Site usage hits count
            SiteTablesAndQueriesList.Add("ListOfURL", " [id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)")
            ' The column names here are compact forms, such as TotalHits, RecentDate and
            ' Last31DayHits, rather than the spaced names of the report tables. [URL] is limited
            ' to nVarchar(255), far narrower than the 2500 used for Web URL elsewhere, so longer
            ' URLs do not fit this column.
            SiteTablesAndQueriesList.Add("UsageHitsTable", "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer,[Last31DayHits] integer")
            ' This table uses even shorter column names (ttotal, rdate, rdayhits) and has no
            ' 31-day column. Any code that reads it must use these names exactly as written.
            SiteTablesAndQueriesList.Add("UsersTotalHitsTable", "[URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer")
            ' The column list matches SiteUsageTempTable exactly, including widths and order. This
            ' lets a summary be built by copying that table row for row.
            SiteTablesAndQueriesList.Add("SiteHitsSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            'Site ContentTypes Table
            SiteTablesAndQueriesList.Add("SiteContentTypesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Content Type] nVarchar(255), [Description] nVarchar(2500), [Group] nVarchar(255), [Document Template] nVarchar(255), [Document Template URL] nVarchar(255), [Read Only] nVarchar(5), [Column References] nVarchar(2500), [Version] int")
            'Site Permission Levels Table
            SiteTablesAndQueriesList.Add("SitePermissionLevelsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Permission Level] nVarchar(255), [Description] nVarchar(2500), [Permissions] nVarchar(2500)")
            'Site Permissions Table
            SiteTablesAndQueriesList.Add("SitePermissionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[Unique] varchar(10),[Unique Ancestor] varchar(255), [Groups/Users] nVarchar(255), [Account Type] nVarchar(20), [Description] nVarchar(2500), [Group Owner] nVarchar(255), [Permission Levels] nVarchar(2500), [Members] nVarchar(2500)")
            'Invited Users and Their Feature Status Table
            SiteTablesAndQueriesList.Add("InvitedUsersFeatureStatusTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Account Display Name] nVarchar(255), [Account Name] nVarchar(255), [Account Type] nVarchar(20), [Permission Levels] nVarchar(2500), [Enterprise Site Collection Features] nVarchar(5), [Enterprise Site Features] nVarchar(5)")
            'Site Alerts Table
            SiteTablesAndQueriesList.Add("SiteAlertsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(455),[List URL] nVarchar(2500), [Alert Title] nVarchar(455), [Alert Type] nVarchar(455), [Alert Frequency] nVarchar (255),[Alert Filter] nVarchar(2500),[Alert Day] nVarchar(250),[Alert Time] DateTime,[Owner] nVarchar(455),[Set for] nVarchar(255),[List Name] nVarchar(455),[Item Name] nVarchar(455), [Delivery Method(s)] nVarchar(25), [Email Recipient] nVarchar(1500),[Alert Status] nVarchar(255)")
            'Site Templates
            SiteTablesAndQueriesList.Add("ListTemplatesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Template] nVarchar(255), [Internal Name] nVarchar(255), [Description] nVarchar(2500), [Document Template] nVarchar(255), [Type] nVarchar(255), [Base Type] nVarchar(255), [Category Type] nVarchar(255), [On Quick Launch] nVarchar(5), [Is Custom Template] nVarchar(255)")
            ' Unlike the neighbouring list template table, this one ends with a numeric [ID] Int
            ' column. It has no custom-template or quick-launch flags.
            SiteTablesAndQueriesList.Add("SiteTemplatesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Category] nVarchar(255), [Template Title] nVarchar(255), [Description] nVarchar(2500), [Template Name] nVarchar(255), [ID] Int")
            'WebParts
            SiteTablesAndQueriesList.Add("WebPartsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Web Part Title] nVarchar(255), [Web Part Name] nVarchar(255), [Parent Folder] nVarchar(2500), [Author] nVarchar(255), [Created Date] DateTime, [Last Modified By] nVarchar(255), [Last Modified Date] DateTime, [Size (in KB)] Float")
            'WebPages
            SiteTablesAndQueriesList.Add("WebPagesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Web Page Title] nVarchar(255), [Web Page URL] nVarchar(2500), [Author] nVarchar(255), [Created On] DateTime, [Last Modified] DateTime, [Page Size (in KB)] Float, [Total Size (in KB)] Float, [Web Part Title] nVarchar(2500)")
            'Recycle Bin Summary Table
            SiteTablesAndQueriesList.Add("RecycleBinSummaryTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Number of Items] Int, [ID] Varchar(100), [Item Name] Varchar(2500), [Item Type] Varchar(255), [Original Location] Varchar(2500), [Deleted Date] DateTime, [Deleted By] Varchar(255),  [Deleted By ID] Varchar(10),  [Deleted By Email] Varchar(100), [Created By] Varchar(255), [Created By ID] Varchar(10), [Created By Email] Varchar(100), [Size] nVarchar(max)")
            'Web Parts Usage Table
            SiteTablesAndQueriesList.Add("WebPartsUtilizationTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Web Part Title] nVarchar(255), [Web Part Name] nVarchar(255),[Size (in KB)] Float, [Web Page Title] nVarchar(255), [Web Page Url] nVarchar(2500)")
            'Groups, Users, and Permissions Table
            SiteTablesAndQueriesList.Add("SiteGroupsandUsersTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Group Name] nVarchar(255), [Inherits Permission] nVarchar(10), [View Membership] nVarchar(20), [Edit Membership] nVarchar(20), [Join/Leave Group] nVarchar(5), [Auto Accept] nVarchar(5), [Permission Levels] nVarchar(2500)")
            'Site Columns Table
            SiteTablesAndQueriesList.Add("SiteColumnsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Column Name] nVarchar(255), [Type Internal Name] nVarchar(255), [Type Display Name] nVarchar(255), [Group] nVarchar(255), [Description] nVarchar(2500), [Required] nVarchar(255), [Default Value] nVarchar(100), [Enforce Unique Values] nVarchar(5), [Push Changes To Lists] nVarchar(5), [ReadOnly Field] nVarchar(5), [Used In Web Content Types] nVarchar(5), [Version] int")
            'Audit Implementation Tables
            'Page Visits Tables
            SiteTablesAndQueriesList.Add("SiteAuditPageVisitsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Page URL] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' The deleted-site audit table follows the common five-column audit shape: Web URL,
            ' Web Title, one subject column, Occurred and Performed By. Here the subject is the
            ' deleted site, stored in a column up to 2500 characters wide.
            SiteTablesAndQueriesList.Add("SiteAuditDeletedSitesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Deleted Site] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' This has the same shape as the deleted-site table, with [Deleted List] as the
            ' subject column. The two can be read with the same code apart from that one column
            ' name.
            SiteTablesAndQueriesList.Add("SiteAuditDeletedListsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Deleted List] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Site Search Table
            SiteTablesAndQueriesList.Add("SiteAuditSearchTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Query] nVarchar(2500), [Search Scope] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Group Created Table
            SiteTablesAndQueriesList.Add("SiteAuditGroupCreatedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Group Deleted Table
            SiteTablesAndQueriesList.Add("SiteAuditGroupDeletedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Group ID] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Group Membership Change Table
            SiteTablesAndQueriesList.Add("SiteAuditGroupMemberAddedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [User Name] nVarchar(255),[Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' The column list is the same as the member-added table above; only the key differs.
            ' Adds and removals are therefore kept apart by which table a row is in, not by a
            ' column value.
            SiteTablesAndQueriesList.Add("SiteAuditGroupMemberDeletedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [User Name] nVarchar(255),[Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' The combined membership table adds an [Action Performed] column before User Name.
            ' This lets one table hold both additions and removals, told apart by that column
            ' instead of by table name.
            SiteTablesAndQueriesList.Add("SiteAuditGroupMemberChangesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Action Performed] nVarchar(255), [User Name] nVarchar(255),[Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Permission Inheritance Changed Table
            SiteTablesAndQueriesList.Add("SiteAuditPermissionInheritanceChangedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Event Name] nVarchar(255),[URL] nVarchar(2500), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Permissions Changed Table
            SiteTablesAndQueriesList.Add("SiteAuditPermissionsChangedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Groups/Users] nVarchar(255), [Occurred] DateTime ,[Old Permission] nVarchar(500),[New Permission] nVarchar(500),[Operation] nVarchar(255),[Changes in Permission] nVarchar(255),[Performed By] nVarchar(255)")
            'Permission Level Added
            SiteTablesAndQueriesList.Add("SiteAuditPermissionLevelAddedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Permission Level] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' Web Title, Permission Level and Performed By are declared Varchar, which is
            ' non-Unicode, while the neighbouring audit tables use nVarchar for the same columns.
            ' [Base Permissions] is nVarchar(4000), the largest fixed length SQL Server allows for
            ' nVarchar, so a wide permission list can still fit.
            SiteTablesAndQueriesList.Add("SiteAuditPermissionLevelModifiedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [URL] nVarchar(2500),[Permission Level ID] nVarchar(255), [Permission Level] Varchar(255),[Base Permissions] nVarchar(4000), [Occurred] DateTime, [Performed By] Varchar(255)")
            ' The deleted permission level table records only [Permission Level ID], with no level
            ' name or base permissions. Showing a readable name for a deletion therefore needs
            ' data from another source.
            SiteTablesAndQueriesList.Add("SiteAuditPermissionLevelDeletedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [URL] nVarchar(2500), [Permission Level ID] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            'Site Features Table
            SiteTablesAndQueriesList.Add("SiteFeaturesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Feature Name] nVarchar(255), [Feature Folder Name] nVarchar(255), [Description] nVarchar(2500), [Action Dependency Feature] nVarchar(255), [Hidden] nVarchar(5), [Version] nVarchar(10)")
            'Site Activity Table
            SiteTablesAndQueriesList.Add("SiteActivityTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(1250),[First Activity Date] DateTime,[First Activity - User Name] nVarchar(1250),[First Activity - Transaction] nVarchar(1250), [Last Activity Date] DateTime, [Last Activity - User Name] nVarchar(1250), [Last Activity - Transaction] nVarchar(1250)")
            'Regional Settings Table
            SiteTablesAndQueriesList.Add("SiteRegionalSettingsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Locale] nVarchar(100), [Time Zone]  nVarchar(100), [Calendar]  nVarchar(100), [Alternate Calendar]  nVarchar(100), [Work Days]  nVarchar(80), [First Day of Week]  nVarchar(50), [First Week of Year] nVarchar(100), [Start Time] nVarchar(40), [End Time] nVarchar(40), [Time Format] nVarchar(40)")
            'Workflow Status Table
            SiteTablesAndQueriesList.Add("SiteWorkflowStatusTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Workflow Name] nVarchar(255), [Initiator] nVarchar(255), [Started On] DateTime,[Last Run] DateTime, [Workflow Status] nVarchar(255), [Task Title] nVarchar(2500),[Task Assigned To] nVarchar(255),[Due Date] DateTime, [Task Status] nVarchar(255), [Outcome] nVarchar(2500)")
            'Permission Level Changes Table
            SiteTablesAndQueriesList.Add("SiteAuditPermissionLevelChangedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[Event] nVarchar(255), [Audit Location] nVarchar(255), [Permission Level ID] nVarchar(255), [Permission Level] Varchar(255),[Old Base Permissions] nVarchar(4000),[New Base Permissions] nVarchar(4000),[Occurred] DateTime,[Performed By] Varchar(255)")
            'Permissions Changes Table
            SiteTablesAndQueriesList.Add("SiteAuditPermissionsChangesTable", "[Occurred] DateTime,[Audit URL] nVarchar(2500), [Event] nVarchar(255),[Group/Users ID] nVarchar(255), [Groups/Users] nVarchar(255),[Old Permission] nVarchar(500),[New Permission] nVarchar(500),[Changes in Permission] nVarchar(255), [Performed By] nVarchar(255)")
            'Audit Log Trim settings Table
            SiteTablesAndQueriesList.Add("SiteAuditSettingsChangedTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(2500), [Occurred] DateTime, [Old Settings] nVarchar(2500), [New Settings] nVarchar(2500), [Performed By] nVarchar(255),[Performed By ID] nVarchar(500)")
            ' This table keeps both [Date Last Deleted] and [Occurred], so a trim can be dated
            ' separately from the moment it was audited. Like the settings-changed table above, it
            ' stores the actor twice: as [Performed By] and as the wider [Performed By ID]
            ' nVarchar(500).
            SiteTablesAndQueriesList.Add("SiteAuditLogTrimmingTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(2500),[Number of Rows Deleted] Int, [Date Last Deleted] DateTime,  [Occurred] DateTime, [Performed By] nVarchar(255),[Performed By ID] nVarchar(500)")
            'Effective Permissions Report
            SiteTablesAndQueriesList.Add("SiteEffectivePermissionsTable", "[Web URL] nVarchar(2500),[Web Title] nVarchar(2500),[User/Group] nVarchar(2500), [Account Type] nVarchar(2500), [Permission inherited from] nVarchar(2500),  [Permission levels] nVarchar(2500),[Description] nVarchar(2500)")
            'Site Inventory table 
            SiteTablesAndQueriesList.Add("SiteCollectionInventoryTable", "[Site Title] nVarchar(2500),[Site URL] nVarchar(2500),[Created Date] DateTime,[Modified Date] DateTime,[Description] nVarchar(2500),[Number of sub-webs] Int,[Cumulative size (MB)] nVarchar(2500),[Number of site groups] Int,[Group Name] nVarchar(2500),[Group Members] nVarchar(2500),[Number of lists] Int,[Number of Content types] Int,[UI version] Float ")
            'Sites Inventory table
            SiteTablesAndQueriesList.Add("SiteInventoryTable", "[Site Title] nVarchar(2500),[Site URL] nVarchar(2500),[Created Date] DateTime,[Modified Date] DateTime,[Description] nVarchar(2500),[Number of columns] Int,[Number of sub-webs] Int,[Number of lists] Int,[Number of groups] Int,[Number of Content types] Int,[Permission Type] nVarchar(2500),[Permission Level] nVarchar(2500),[Groups/Users] nVarchar(2500) ")
        Catch ex As Exception
            ' The log line names this function, and the exception is swallowed after it is logged.
            ' A caller cannot tell a complete catalogue from a partial one except by checking for
            ' the keys it needs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "SiteTablesAndQueries()", Err.Description)
        End Try
        ' The table is always returned, never Nothing. After a failed Add it holds only the
        ' entries added before the exception, in the order of the Add calls.
        Return SiteTablesAndQueriesList
    End Function
End Class
