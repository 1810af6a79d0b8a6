' Builds the SQL column layouts for report tables, maps a report column to the .NET type name that
' its SQL type stands for, finds SharePoint lists from a URL or root-folder name, and makes report
' names unique. Each table layout is a Hashtable keyed by table name, whose value is a
' comma-separated string of "[Column] sqltype" parts. GetFieldDataType loads the hashtable for the
' chosen report category and parses that string. GetListFromGivenURL opens a site and web, then
' passes the web to GetListFromInternalName. When a list is found, both the site and the web stay
' open for the caller to dispose. checkValidNames keeps a Queue and a Hashtable of names already
' taken and calls itself until it reaches a free name.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Web
Imports System.Collections.Generic
Imports System.Security
Imports Pelvera.Office.Application.Security
Imports System.IO
Imports Microsoft.SharePoint.Utilities
Imports SPCOM = Microsoft.SharePoint.Administration
Partial Public Class DataTableOperations

#Region " Sql Tables & Queries "

    ' Another copy of ListTablesAndQueries; the one built is in DataTableOperations.ListAndWebAppTables.vb.
#If DUPLICATE_COPY Then
    ''' <summary>
    ''' Each value is one comma-separated string of "[Column Name] sqltype" parts. GetFieldDataType
    ''' splits it on commas, so no part of a definition may contain a comma. This version takes no
    ''' parameters, so it is not the one GetFieldDataType reaches, because that method passes
    ''' arguments.
    ''' </summary>
    Private Shared Function ListTablesAndQueries() As Hashtable
        Dim _listTablesAndQueries As New Hashtable()
        ' Hashtable.Add throws on a repeated key. The Catch then logs the message, and the table
        ' is returned holding only the entries added before the failure.
        Try

            'List Settings - START
            _listTablesAndQueries.Add("ListHitsMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[List URL] nvarchar(max),[List Name] nvarchar(max),[TotalHits] integer")
            ' The type after the closing bracket is what GetFieldDataType reads. Here every column
            ' is nVarchar, so each one maps to System.String.
            _listTablesAndQueries.Add("ListEffectivePermissionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Name] nVarchar(255), [User/Group] nVarchar(255), [Account Type] nVarchar(255), [Permission inherited from] nVarchar(255), [Permission levels|Description] nVarchar(255)")
            ' This single string has columns of four SQL types. Int maps to System.Int32, Float to
            ' System.Double, DateTime to System.DateTime, and nVarchar to System.String.
            _listTablesAndQueries.Add("ListSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Number of Folders] Int, [Number of Items] Int, [List Size (in MB)] Float, [Number of Users] Int, [Number of Columns] Int, [Author] nVarchar(255), [Created Date] DateTime, [Last Modified Date] DateTime, [Last Item Deleted Date] DateTime")
            _listTablesAndQueries.Add("ListGeneralSettingsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Description] nVarchar(2500), [Attachments Enabled] nVarchar(5), [On Quick Launch Bar] nVarchar(5), [Permission Inheritance] nVarchar(5), [Versioning Enabled] nVarchar(5), [Minor Versions Enabled] nVarchar(5), [Folder Creation Enabled] nVarchar(5), [RSS Enabled] nVarchar(5),[EMail Enabled] nVarchar(10), [Major Version Limit] Int, [Major With Minor Version Limit] Int, [Unique Role Assignments] nVarchar(5), [Force Check Out] nVarchar(5), [Allow Content Types] nVarchar(5), [Allow Everyone To View Items] nVarchar(5)")
            _listTablesAndQueries.Add("ListViewsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [View Name] nVarchar(255), [View Type] nVarchar(255), [Default View] nVarchar(5), [Display Items in Batches] nVarchar(10), [Number of Items to Display] int")
            _listTablesAndQueries.Add("ListColumnsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Column Name] nVarchar(255), [Type] nVarchar(255), [Description] nVarchar(2500), [Required] nVarchar(5), [Default Value] nVarchar(100), [ReadOnly Field] nVarchar(5), [Version] int")
            _listTablesAndQueries.Add("ListFileTypesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [File Type] nVarchar(255), [Count] Int, [Total Size (in MB)] Float")
            _listTablesAndQueries.Add("ListPermissionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255),[Account Type] nVarchar(25), [Groups/Users] nVarchar(255),[Display Name] nVarchar(255),[Full Name] nVarchar(255),[Designation] nVarchar(255),[Company Name] nVarchar(255), [Description] nVarchar(1500), [Group Owner] nVarchar(300),[Permission Levels] nVarchar(2500),[Group Members] nVarchar(700)")
            _listTablesAndQueries.Add("ListItemsSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Item URL] nVarchar(255), [Item Name] nVarchar(455), [Created By] nVarchar(255), [Created Date] DateTime, [Modified By] nVarchar(255), [Modified Date] DateTime,[Has Published Version] nVArchar(10), [Content Type] nVArchar(255), [Number of Attachments] nVArchar(255), [Attachments] int, [Size (in MB)] Float")
            _listTablesAndQueries.Add("ListItemsSecurityTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Item URL] nVarchar(255), [Item Name] nVarchar(455), [Groups/Users] nVarchar(255), [Permission Levels] nVarchar(2500)")
            _listTablesAndQueries.Add("ListCheckedOutDocumentsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Created By] nVarchar(255), [Created Date] DateTime, [Size (in MB)] Float, [Checked Out By] nVarchar(255), [Checked Out Date] DateTime, [Check Out Status] nVarchar(255)")
            ' Unlike most layouts here, this one has no [Web URL] or [Web Title] column. A lookup
            ' of those names in this table finds no match and yields an empty type name.
            _listTablesAndQueries.Add("ListVersionHistoryTable", "[Item URL] nVarchar(2500), [Latest Version] Float, [Number of Versions] Int, [Version ID] Float, [Created By] nVarchar(255), [Created Date] DateTime, [Modified By] nVarchar(255), [Modified Date] DateTime, [Size (in MB)] Float")
            _listTablesAndQueries.Add("ListWorkflowTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Workflow Template] nVarchar(255), [Workflow Name] nVarchar(255), [Description] nVarchar(2500), [Created Date] DateTime, [Modified Date] DateTime, [Task List] nVarchar(255), [History List] nVarchar(255), [Allow Manual Start] nVarchar(5), [Auto Start Workflow On Item Creation] nVarchar(5), [Auto Start Workflow On Item Change] nVarchar(5), [Permissions] nVarchar(2500)")
            _listTablesAndQueries.Add("ListWorkflowStatusTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Item URL] nVarchar(255), [Item Name] nVarchar(455), [Workflow Status] nVarchar(455),  [Workflow Name] nVarchar(255), [Initiator] nVarchar(255), [Started On] DateTime,[Last Run] DateTime, [Task Title] nVarchar(2500),[Task Assigned To] nVarchar(255),[Due Date] DateTime, [Task Status] nVarchar(255), [Outcome] nVarchar(2500)")
            _listTablesAndQueries.Add("ListHitsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List URL] nVarchar(2500), [List Name] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Last Accessed Day] DateTime, [Last Accessed Day Hits] Int")
            ' [Visited Time] is declared as sql_variant, which GetFieldDataType maps to
            ' System.Object.
            _listTablesAndQueries.Add("ListVisitsTable", "[Front-end Web Server] nVarchar(700), [Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Name] nVarchar(255),[Item URL] nVarchar(2500),[Total Visit Count] Int,[Item Name] nVarchar(255),[Item ID] Int,[Visit Count] Int,[Action] nVarchar(100),[Item Visit URL] nVarchar(2500), [Visited By] nVarchar(255), [Visited Date] DateTime,[Visited Time] sql_variant")
            'Item Level Permissions
            _listTablesAndQueries.Add("ListFoldersSecurityTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255),[List Name] nVarchar(255), [Folder Name] nVarchar(255), [Folder URL] nVarchar(2500), [Groups/Users] nVarchar(255), [Permission Levels] nVarchar(2500)")

            'Audit Settings
            _listTablesAndQueries.Add("ListAuditVisitedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255),[Display Name] nVarchar(255),[Full Name] nVarchar(255),[Designation] nVarchar(255),[Company Name] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditUpdatedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditItemsActionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255),[Action] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditCheckedInItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditCheckedOutItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditDeletedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditRestoredItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditCopiedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Source URL] nVarchar(255), [Destination URL] nVarchar(255),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditRenamedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Old Name] nVarchar(255), [New Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("ListAuditContentTypesAddedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Content Type Name] nVarchar(255), [Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            _listTablesAndQueries.Add("SiteLevelNewlyAddedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Item Name] nVarchar(800), [Created By - User Name] nVarchar(255), [Created By - Display Name] nVarchar(255), [Created Date] DateTime, [Size (in MB)] Float")
            _listTablesAndQueries.Add("SiteLevelModifiedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Item Name] nVarchar(800), [Modified By - User Name] nVarchar(255), [Modified By - Display Name] nVarchar(255), [Modified Date] DateTime, [Size (in MB)] Float")
            _listTablesAndQueries.Add("SiteLevelDeletedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Item Name] nVarchar(800), [Deleted By - User Name] nVarchar(255), [Deleted By - Display Name] nVarchar(255), [Deleted Date] DateTime,[Created By - User Name] nVarchar(255),[Created date] DateTime,[Last Modified By - User Name] nVarchar(255),[Last Modified Date] DateTime,[Size (in MB)] Float")
            ' The leading space before the first bracket is harmless. GetFieldDataType cuts each
            ' part from its first "[" before it reads the type.
            _listTablesAndQueries.Add("ListActivityTable", " [Web URL] nVarchar(2500), [Web Title] nVarchar(1250), [List URL] nVarchar(2500), [List Name] nVarchar(1250), [First Activity Date] DateTime, [First Activity - User Name] nVarchar(1250), [First Activity - Item Name] nVarchar(1250),[First Activity - Item URL] nVarchar(1250),[First Activity - Transaction] nVarchar(1250), [Last Activity Date] DateTime, [Last Activity - User Name] nVarchar(1250), [Last Activity - Item Name] nVarchar(1250),[Last Activity - Item URL] nVarchar(1250),[Last Activity - Transaction] nVarchar(1250)")
            'List Settings - END
            '**********************************************************************************************
            _listTablesAndQueries.Add("ListAuditCustomEventsTable", " [Web URL] nVarchar(2500), [Web Title] nVarchar(1250), [List Name] nVarchar(1250), [Item URL] nVarchar(1250), [Item Type] nVarchar(1250), [Item Name] nVarchar(1250), [Event Name] nVarchar(2500), [Event Data] nVarchar(2500),[Occurred] DateTime, [Performed By] nVarchar(1250),[Performed By ID] nVarchar(1250)")
            '***********************************************************************************************
            'New Reports For List Inventory Report - 7.0
            _listTablesAndQueries.Add("ListInventoryTable", "[List Title] nVarchar(2500),[List URL] nVarchar(2500),[Created Date] DateTime,[Modified Date] DateTime,[Description] nVarchar(2500),[List Template] nVarchar(255),[Base Type] nVarchar(255),[Number of List Items] Int,[Permission Type] nVarchar(2500),[Permission Level] nVarchar(2500),[Groups/Users] nVarchar(2500),[File Type] nVarchar(2500),[Number of Columns] Int")
            _listTablesAndQueries.Add("ListItemInventoryTable", "[List Name] nVarchar(2500),[List Item URL] nVarchar(2500),[List Item ID] nVarchar(255) ,[List Item Title] nVarchar(255),[Author] nVarchar(255),[Created Date] DateTime,[Editor] nVarchar(255),[Modified Date] DateTime,[Permission Type] nVarchar(2500),[Permission Level] nVarchar(2500),[Groups/Users] nVarchar(2500),[File Directory] nVarchar(2500),[File Type] nVarchar(255),[Version] nVarchar(255) ,[File Size (in MB)] Float")

        Catch ex As Exception
            ' The error is only logged and not rethrown, so callers still get a Hashtable back,
            ' which may be partly filled.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListTablesAndQueries()", ex.Message)
        End Try
        ' The same Hashtable instance that was filled above is returned, with one entry per table
        ' name.
        Return _listTablesAndQueries
    End Function
#End If
#End Region

#Region " WebApplicationQueries"
    ' Another copy of WebApplicationTablesAndQueries; the one built is in DataTableOperations.ListAndWebAppTables.vb.
#If DUPLICATE_COPY Then
    ''' <summary>
    ''' This follows the same "[Column] sqltype" format as the list tables, keyed by table name. It
    ''' also takes no parameters, while GetFieldDataType calls WebApplicationTablesAndQueries with
    ''' one argument.
    ''' </summary>
    Private Shared Function WebApplicationTablesAndQueries() As Hashtable
        Dim _webApplicationTablesAndQueries As New Hashtable()
        Try

            ' Two keys, this one and AlternateAccessExternalResourceTable, carry identical column
            ' definitions.
            _webApplicationTablesAndQueries.Add("AlternateAccessMappingsTable", "[Web Application] nVarchar(500),[Internal URL] nVarchar(500), [URL Zone] nVarchar(500), [Public URL for Zone] nVarchar(500)")

            _webApplicationTablesAndQueries.Add("AlternateAccessExternalResourceTable", "[Web Application] nVarchar(500),[Internal URL] nVarchar(500), [URL Zone] nVarchar(500), [Public URL for Zone] nVarchar(500)")

            ' [Zone] and [Authentication Provider] are limited to 10 characters in this layout.
            _webApplicationTablesAndQueries.Add("WebApplicationSummaryTable", "[Web Application] nVarchar(255), [Version] Int, [Host Name] nVarchar(255), [Port Number] Int, [Zone] nVarchar(10), [Allow Anonymous] nVarchar(5), [Authentication Mode] nVarchar(255), [Authentication Provider] nVarchar(10), [Use Secure Sockets Layer] nVarchar(5), [Application Pool Name] nVarchar(255), [Application Pool Status] nVarchar(255), [Identity Type] nVarchar(255), [User Name] nVarchar(255), [Number of Content Databases] Int, [Content Databases] nVarchar(2500)")
            _webApplicationTablesAndQueries.Add("WebApplicationSiteCollectionSummaryTable", "[Web Application] nVarchar(255), [Site Collection URL] nVarchar(2500), [Created Date] DateTime, [Last Item Modified Date] DateTime, [Last Content Modified Date] DateTime, [Last Security Modified Date] DateTime, [Primary Owner Name] nVarchar(255), [Primary Owner Display Name] nVarchar(255), [Primary Owner E-Mail] nVarchar(255), [Secondary Owner Name] nVarchar(255), [Secondary Owner Display Name] nVarchar(255), [Secondary Owner E-Mail] nVarchar(255), [Number of sub-webs] Int, [Number of Users] Int, [Number of Groups] Int, [Number of Alerts] Int, [Content Database Name] nVarchar(255)")
            _webApplicationTablesAndQueries.Add("WebApplicationSiteCollectionQuotaAndLocksTable", "[Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Owner Login Name] nVarchar(255), [Quota Template] nVarchar(255), [Storage Maximum Level (in MB)] Float, [Current Storage Used (in MB)] Float, [Storage Warning Level (in MB)] Float, [Read Locked] nVarchar(5), [Write Locked] nVarchar(5)")
            _webApplicationTablesAndQueries.Add("WebApplicationUseConfirmationAndDeletionTable", "[Web Application] nVarchar(255), [Send Unused Site Collection E-Mail Notification] nVarchar(5), [Send Notifications After (in days)] Int, [Unconfirmed Site Collection Deletion Enabled] nVarchar(5), [Number of Notifications Before Deletion] Int")
            _webApplicationTablesAndQueries.Add("WebApplicationSelfServiceSiteManagementTable", "[Web Application] nVarchar(255), [Self Service Site Creation Enabled] nVarchar(5), [Require Secondary Contact] nVarchar(5)")
            _webApplicationTablesAndQueries.Add("WebApplicationGeneralSettingsTable", "[Web Application] nVarchar(255), [Default Time Zone] nVarchar(2500), [Default Quota Template] nVarchar(255), [Presence Enabled] nVarchar(5), [Maximum Upload Size (in MB)] Float, [Alerts Enabled] nVarchar(5), [Alerts Limited] nVarchar(5), [Maximum Alerts] Int, [RSS Feeds Enabled] nVarchar(5), [Blog API Enabled] nVarchar(5), [Blog API Authentication Enabled] nVarchar(5), [Security Validation Enabled] nVarchar(5), [Security Validation Expires] nVarchar(5), [Security Validation Timeout (in mins)] Int, [Send Login Credentials By E-Mail] nVarchar(5), [Event Handlers Enabled] nVarchar(5), [Delete Log Entries] nVarchar(5), [Log Retention Period (in days)] Int, [Recycle Bin Enabled] nVarchar(5), [Recycle Bin Cleanup Enabled] nVarchar(5), [Recycle Bin Retention Period (in days)] Int, [Second Stage Recycle Bin Quota (in percentage)] Int")
            _webApplicationTablesAndQueries.Add("WebApplicationEmailSettingsTable", "[Web Application] nVarchar(255), [From Address] nVarchar(255), [Reply To Address] nVarchar(255), [Outbound SMTP Server] nVarchar(255)")
            _webApplicationTablesAndQueries.Add("WebApplicationContentDatabaseTable", "[Web Application] nVarchar(255), [Database Name] nVarchar(255), [Database Status] nVarchar(25), [Database Server] nVarchar(255), [Current Number of Sites] Int, [Site Level Warning] Int, [Maximum Number of Sites] Int, [Disk Size Required For Backup (in MB)] Float")
            _webApplicationTablesAndQueries.Add("WebApplicationDataRetrievalSettingsTable", "[Web Application] nVarchar(255), [Inherit Central Administration Application Settings] nVarchar(5), [Data Retrieval Services] nVarchar(2500), [Limit Response Size (in KB)] Float, [Data Source Time-out (in secs)] Int, [Services Enabled] nVarchar(5), [Update Support Enabled] nVarchar(5)")

            _webApplicationTablesAndQueries.Add("WebApplicationWebPartPagesSecurityTable", "[Web Application] nVarchar(255), [Allow Web Parts To Communicate] nVarchar(5), [Allow Access To Web Part Catalog] nVarchar(5)")
            'New Table
            _webApplicationTablesAndQueries.Add("WebApplicationUserPermissionsTable", "[Web Application] nVarchar(255), [User Permissions] nVarchar(2500)")

            _webApplicationTablesAndQueries.Add("AuthenticationProvidersTable", "[Web Application] nVarchar(500),[Zone] nVarchar(500),[Allow Anonymous] nVarchar(5),[Authentication Mode] nVarchar(255),[Allow Client Object Model Requires Use RemoteAPIs Permission] nVarchar(5),[Enable Client Integration] nVarchar(5),[Disable Kerberos] nVarchar(5),[Allow Use Basic Authentication] nVarchar(5)")

            ' [Client IP Address] is kept as text. Like every nVarchar column, it maps to
            ' System.String.
            _webApplicationTablesAndQueries.Add("WebApplicationPageVisitsTable", "[Front-end Web Server] nVarchar(700), [Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Page URL] nVarchar(2500), [User] nVarchar(255), [Client IP Address] nVarchar(255), [Visited Date] DateTime")
            _webApplicationTablesAndQueries.Add("WebApplicationSiteCollectionWorkflowTemplatesTable", "[Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Workflow Template Name] nVarchar(255), [Description] nVarchar(2500), [Associations] Int,[In Progress] Int")

            _webApplicationTablesAndQueries.Add("WebApplicationSiteCollectionAdministratorsTable", "[Web Application] nVarchar(255), [Site Collection URL] nVarchar(2500), [Created Date] DateTime, [Admin Type] nVarchar(10), [Admin Name] nVarchar(255), [Admin Login Name] nVarchar(255), [Admin E-Mail] nVarchar(255)")
            _webApplicationTablesAndQueries.Add("WebApplicationFeaturesTable", "[Web Application] nVarchar(255), [Feature Name] nVarchar(255), [Feature Folder Name] nVarchar(255), [Description] nVarchar(2500), [Action Dependency Feature] nVarchar(255), [Hidden] nVarchar(5)")
            _webApplicationTablesAndQueries.Add("WebApplicationSiteCollectionFeaturesTable", "[Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Feature Name] nVarchar(255), [Feature Folder Name] nVarchar(255), [Description] nVarchar(2500), [Action Dependency Feature] nVarchar(255), [Hidden] nVarchar(5)")
            _webApplicationTablesAndQueries.Add("FarmFeaturesTable", "[Feature Name] nVarchar(255),[Feature Folder Name] nVarchar(255),[Description] nVarchar(2500),[Action Dependency Feature] nVarchar(255),[Hidden] nVarchar(5),[Version] nVarchar(10)")


            ' The type is parsed case-insensitively, so nVarchar here and Varchar in the managed
            ' path table both reach the same System.String result.
            _webApplicationTablesAndQueries.Add("WebApplicationBlockedFileTypesTable", "[Web Application] nVarchar(500), [Blocked File Types] nVarchar(50)")
            ' The columns here use plain Varchar. GetFieldDataType lowercases the type and checks
            ' for "varchar", so they still map to System.String.
            _webApplicationTablesAndQueries.Add("WebApplicationManagedPathTable", "[Web Application] Varchar(255), [Number of Managed Paths] Int, [Managed Path Name] Varchar(255), [Managed Path Type] Varchar(255)")

        Catch

            ' A bare Catch still fills the VB Err object, so Err.Description carries the
            ' exception's message into the log.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "WebApplicationTablesAndQueries()", Err.Description)
        End Try
        ' If an Add failed, the returned table holds only the entries added before that point.
        Return _webApplicationTablesAndQueries
    End Function
#End If

#End Region
    ''' <summary>
    ''' This returns a .NET type name as a string: System.String, System.Int32, System.Double,
    ''' System.DateTime or System.Object. It returns an empty string when the category, table or
    ''' column is not found, or when an error is caught and logged.
    ''' </summary>
    Public Shared Function GetFieldDataType(ByVal reportCategory As String, ByVal tableName As String, ByVal fieldName As String, Optional ByVal reportName As String = "") As String
        Dim _fieldDatatype As String = ""
        Dim _availableTablesAndQueries As New Hashtable

        Dim _fields() As String
        ' A reportName passed in takes priority. Only an empty one falls back to the shared
        ' Common.GReportName. Because And rather than AndAlso is used, both comparisons are always
        ' evaluated.
        If reportName = "" And Common.GReportName <> "" Then
            reportName = Common.GReportName
        End If
        Try
            Dim _field As String = ""
            Dim tableColumns As String = ""
            Dim _datatype As String = ""

            ' The match is case-sensitive, and each category accepts exactly two spellings. Any
            ' other value leaves the hashtable empty, so ContainsKey fails and the result stays
            ' empty.
            Select Case reportCategory
                Case "Web Application", "WEBAPPLICATION"
                    _availableTablesAndQueries = WebApplicationTablesAndQueries("")
                Case "Site", "SITE"
                    _availableTablesAndQueries = SiteTablesAndQueries()
                Case "List", "LIST"
                    'List item metadata report 
                    If Not String.Equals(Common.GReportName, "List Item Metadata") Or Not String.Equals(Common.GReportName, "Managed Metadata Collection") Then

                        _availableTablesAndQueries = ListTablesAndQueries(Nothing, "", "", "", "")
                    End If
            End Select
            ' The two metadata reports short-circuit to System.String for every column, whatever
            ' table or field is asked for. This check runs only after the category's hashtable has
            ' been built.
            If reportName = "List Item Metadata" Or reportName = "Managed Metadata Collection" Or reportName = "List Item Metadata" Or reportName = "Managed Metadata Collection" Then
                _fieldDatatype = "System.String"
                Return _fieldDatatype
            End If
            ' An unknown table name skips all parsing and leaves _fieldDatatype as an empty
            ' string.
            If _availableTablesAndQueries.ContainsKey(tableName) Then
                tableColumns = ""
                _datatype = ""
                ' The field name is wrapped in brackets so the match covers the whole column name.
                ' For example, "[Hits]" does not match inside "[Total Hits]", because the "[" must
                ' come directly before the name.
                fieldName = "[" & fieldName & "]"
                tableColumns = CStr(_availableTablesAndQueries.Item(tableName))
                ' The string overload of Split is passed a one-character string. VB turns it into
                ' the comma character, so each element is one column definition, possibly with
                ' leading spaces.
                _fields = tableColumns.Split(",")
                Dim num As Integer

                ' The first column whose definition contains the bracketed name, ignoring case,
                ' wins, and the loop exits there. If no column matches, _datatype stays empty,
                ' none of the branches below apply, and an empty string is returned.
                For num = 0 To _fields.Length - 1
                    If LCase(_fields(num)).Contains(LCase(fieldName)) Then
                        ' Worked example for " [Total Hits] Int". The text is cut at the first "["
                        ' to give "[Total Hits] Int", and then at the "]" to give "] Int".
                        ' Removing the bracket and trimming gives "Int", which is lowercased to
                        ' "int" and maps to System.Int32.
                        _field = _fields(num).Substring(_fields(num).IndexOf("["))
                        _datatype = _field.Substring(_field.IndexOf("]"))
                        _datatype = _datatype.Remove(0, 1).Trim()

                        Exit For
                    End If
                Next

                _datatype = LCase(_datatype)

                ' The checks run in this order on the lowercased type. None of "nvarchar",
                ' "datetime" or "sql_variant" contains "int", so each type reaches only its own
                ' branch.
                If _datatype.Contains("varchar") Then
                    _fieldDatatype = "System.String"
                ElseIf _datatype.Contains("int") Then
                    _fieldDatatype = "System.Int32"
                ElseIf _datatype.Contains("float") Then
                    _fieldDatatype = "System.Double"
                ElseIf _datatype.Contains("datetime") Then
                    _fieldDatatype = "System.DateTime"
                ElseIf _datatype.Contains("sql_variant") Then
                    _fieldDatatype = "System.Object"
                End If
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetFieldDataType()", ex.Message)
        Finally

            ' Finally runs before the Return below, so only the local reference is cleared. The
            ' value being returned is not affected.
            _availableTablesAndQueries = Nothing
        End Try

        Return _fieldDatatype
    End Function

    ''' <summary>
    ''' Finds a list from a list address. The last path segment is taken as the list's root
    ''' folder name, and the part before it as the address of the site to open. For an address
    ''' ending in /sites/a/Docs/, the trailing slash is removed, the site is opened at
    ''' .../sites/a, and "Docs" is looked up. A list found keeps its web and site open: the
    ''' caller disposes list.ParentWeb and its Site after using the list.
    ''' </summary>
    Public Shared Function GetListFromGivenURL(ByVal _url As String) As SPList
        ' After any error is logged, Resume Next continues with the statement after the one that
        ' failed. If nothing was found, the function then still returns Nothing.
        On Error GoTo ex
        Dim _currentList As SPList = Nothing
        Dim _listName As String
        Dim _web As SPWeb = Nothing
        Dim _site As SPSite = Nothing

        ' Only one trailing slash is removed, so the last path segment is the list name rather
        ' than an empty string.
        If _url.EndsWith("/") Then
            _url = Mid(_url, 1, Len(_url) - 1)
        End If

        ' The site is opened at everything before the last "/". SPSite.OpenWeb() with no arguments
        ' opens the web at that URL, which may be a subsite rather than the collection's root web.
        Dim _siteCollectionURL As String = Mid(_url, 1, (InStrRev(_url, "/")) - 1)
        If LCase(_url & "/").EndsWith("/lists/") Then
            _siteCollectionURL = Mid(_url, 1, (InStrRev(_url, "/")) - 1)
        End If

        ' The text after the last slash is matched against root-folder names, not list titles.
        _listName = Mid(_url, InStrRev(_url, "/") + 1)
        _site = New SPSite(_siteCollectionURL)
        _web = _site.OpenWeb()
        If Not _web Is Nothing Then
            ' Root folder data is requested here so that RootFolder.Name can be read while the
            ' lists are scanned.
            _web.Lists.IncludeRootFolder = True
            _currentList = GetListFromInternalName(_web, _listName)
            If _currentList Is Nothing Then
                ' The web is disposed only when no list was found. A returned list still depends
                ' on its ParentWeb being open.
                _web.Dispose()
            End If
        End If
        ' The site is released on the same condition as the web. When a list is found, both stay
        ' open and the caller becomes responsible for them.
        If _currentList Is Nothing AndAlso Not _site Is Nothing Then
            _site.Dispose()
        End If
        Return _currentList
ex:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetListFromGivenURL()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the list in the given web whose root folder name matches listName, ignoring
    ''' case, or Nothing if none matches. The web passed in is left open either way, since the
    ''' list returned needs its ParentWeb; the caller disposes it after using the list.
    ''' </summary>
    Public Shared Function GetListFromInternalName(ByVal web As SPWeb, ByVal listName As String) As SPList
        ' If an error occurs while the lists are enumerated, Resume Next logs it and continues.
        ' The function then falls through to return Nothing when no earlier match was returned.
        On Error GoTo ex
        Dim _list As SPList
        Dim _listCollection As SPListCollection = Nothing
        Dim _reqList As SPList = Nothing
        _list = Nothing
        _reqList = Nothing
        ' One leading slash is dropped, so "/Docs" is compared as "Docs".
        If String.Compare(Left(listName, 1), "/") = 0 Then
            listName = Right(listName, Len(listName) - 1)
        End If
        _listCollection = web.Lists

        ' This is set on the collection before enumeration so that each list's RootFolder.Name is
        ' loaded with it.
        _listCollection.IncludeRootFolder = True

        For Each _list In _listCollection
            ' The comparison ignores case, and the first matching list is returned. Lists with the
            ' same root-folder name that come later are never reached.
            If String.Compare(_list.RootFolder.Name, listName, True) = 0 Then
                _listCollection = Nothing

                Return _list
            End If

        Next
        ' _reqList is never assigned a list, so reaching this line means no root folder matched
        ' and Nothing is returned.
        Return _reqList
ex:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetListFronGivenURL()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' This returns a name not already in collection and records it in both collection and
    ''' hashCollection. Only collection is checked for a clash, and index is passed ByVal, so the
    ''' caller's counter does not change.
    ''' </summary>
    Public Shared Function checkValidNames(ByVal name As String, ByVal collection As Queue, ByVal index As Integer, ByVal hashCollection As Hashtable) As String

        ' A name already in use has its part after the last underscore replaced, if it has one.
        If collection.Contains(name) Then
            ' Everything from the last underscore on is replaced. With index 1, "Report_1"
            ' becomes "Report_2", and "My_Report_1" becomes "My_Report_2".
            If name.LastIndexOf("_") >= 0 Then
                ' A name with no underscore keeps its full text and gets a suffix added. For
                ' example, "Report" at index 1 becomes "Report_2".
                name = name.Substring(0, name.LastIndexOf("_"))
            End If
            ' The counter rises on every clash. If both "Report" and "Report_2" are taken, the
            ' calls go from index 1 to 2 to 3, and the result is "Report_3".
            index = index + 1
            name = name & "_" & index.ToString
            ' The recursion ends only when a candidate is not in collection. Each level raises
            ' index by one, so the depth equals the number of clashes met.
            name = checkValidNames(name, collection, index, hashCollection)
        Else
            name = name
            ' Hashtable.Add throws if hashCollection already has this key, even when collection
            ' lacks it. There is no handler here, so the exception passes to the caller.
            hashCollection.Add(name, "")
            ' The chosen name is enqueued so that later calls treat it as taken.
            collection.Enqueue(name)
        End If

        Return name
    End Function
End Class
