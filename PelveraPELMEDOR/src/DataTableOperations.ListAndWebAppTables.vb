' Builds two fixed catalogues that map report table names to SQL Server column-definition strings:
' bracketed column names, each followed by a type such as nVarchar(n), Int, Float, DateTime or
' sql_variant. Each function creates a fresh Hashtable on every call and fills it with a run of
' Add calls inside one Try block. If any call fails, it writes to the error log and returns
' whatever entries were added before the failure. The two functions share no state, so they can be
' called in any order and any number of times.
Imports System.Collections
Imports System.Data
Imports Pelvera.Office.Application.Exporting
Imports Pelvera.Office.Application.Logging
Imports System.Threading

Partial Public Class DataTableOperations
    ''' <summary>
    ''' Returns the catalogue for list, item, audit, site-level and inventory reports. Each key is a
    ''' table name and each value is the comma-separated column list for that table. The values are
    ''' plain strings, so a caller has to look each one up by its exact key.
    ''' </summary>
    Private Shared Function ListTablesAndQueries(Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal url As String = "", Optional ByVal view As String = "", Optional ByVal metadataFormat As String = "", Optional ByVal reportName As String = "") As Hashtable

        ' A new Hashtable is made on each call, so a caller that edits the returned table does not
        ' affect later calls. Hashtable enumeration does not follow the order of the Add calls
        ' below, so a caller that loops over the table sees the keys in no set order.
        Dim tablesAndQueries As New Hashtable

        ' Hashtable.Add throws when a key is already present. Because every Add sits in this one
        ' Try block, a repeated key skips every entry after it, and the caller receives a shorter
        ' table with only a log line to show for it.
        Try

            ' This key and ListHitsTable further down are different strings with different column
            ' names ([TotalHits] here, [Total Hits] there), so both entries exist side by side.
            ' The nvarchar(max) columns have no fixed length limit.
            tablesAndQueries.Add("ListHitsMonthlyUsage", "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[List URL] nvarchar(max),[List Name] nvarchar(max),[TotalHits] integer")
            ' identity(1,1) makes the database number [id] itself, starting at 1 and adding 1 for
            ' each row. Rows written to this table therefore supply only [URL] and [AbsoluteUrl].
            ' The leading space in the string has no effect in SQL.
            tablesAndQueries.Add("ListOfURL", " [id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)")

            ' This is the list-level permissions layout. The item-level table on the next line
            ' repeats these columns but puts [Item URL], [Item Type] and [Item Name] between [List
            ' Name] and [Account Type].
            tablesAndQueries.Add("ListEffectivePermissionsTable", " [User/Group] nVarchar(255),[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Name] nVarchar(255), [Account Type] nVarchar(255), [Permission inherited from] nVarchar(255), [Permission levels] nVarchar(255) , [Description] nVarchar(2500)")
            ' Because of the three extra item columns in the middle, rows built for the list-level
            ' layout do not line up column by column with this one.
            tablesAndQueries.Add("ItemEffectivePermissionsTable", " [User/Group] nVarchar(255),[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Name] nVarchar(255),[Item URL] nVarchar(255), [Item Type] nVarchar(255), [Item Name] nVarchar(255), [Account Type] nVarchar(255), [Permission inherited from] nVarchar(255), [Permission levels] nVarchar(255) , [Description] nVarchar(2500)")
            ' Counts are Int, sizes in megabytes are Float, and the three date columns are
            ' DateTime, so the values stored here must convert to those SQL types.
            tablesAndQueries.Add("ListSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Number of Folders] Int, [Number of Items] Int, [List Size (in MB)] Float, [Number of Users] Int, [Number of Columns] Int, [Author] nVarchar(255), [Created Date] DateTime, [Last Modified Date] DateTime, [Last Item Deleted Date] DateTime")
            ' Most flag columns are nVarchar(5). That is exactly wide enough for the text False (5
            ' characters) and True (4). [EMail Enabled] and the last three flags allow 10
            ' characters.
            tablesAndQueries.Add("ListGeneralSettingsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Description] nVarchar(2500), [Attachments Enabled] nVarchar(5), [On Quick Launch Bar] nVarchar(5), [Permission Inheritance] nVarchar(5), [Versioning Enabled] nVarchar(5), [Minor Versions Enabled] nVarchar(5), [Folder Creation Enabled] nVarchar(5), [RSS Enabled] nVarchar(5),[EMail Enabled] nVarchar(10), [Major Version Limit] Int, [Major With Minor Version Limit] Int, [Unique Role Assignments] nVarchar(5), [Force Check Out] nVarchar(5), [Allow Content Types] nVarchar(5), [Allow Everyone To View Items] nVarchar(5), [Is Site Assets Library] nVarchar(10), [Throttling Enabled] nVarchar(10), [Enforce Data Validation] nVarchar(10)")
            ' [Number of Items to Display] is the only numeric column. Every other view setting is
            ' stored as short text.
            tablesAndQueries.Add("ListViewsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [View Name] nVarchar(255), [View Type] nVarchar(255), [Default View] nVarchar(5), [Allow Inline Editing] nVarchar(10), [Allow Individual Item Checkboxes] nVarchar(10), [Display Items in Batches] nVarchar(10), [Number of Items to Display] int")
            ' [Default Value] is limited to 100 characters. [Version] is an Int here, while the
            ' inventory tables below store their version as text.
            tablesAndQueries.Add("ListColumnsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Column Source] nVarchar(255), [Column Name] nVarchar(255), [Type] nVarchar(255), [Description] nVarchar(2500), [Required] nVarchar(5), [Default Value] nVarchar(100), [Enforce Unique Values] nVarchar(5), [ReadOnly Field] nVarchar(5), [Version] int")
            ' Holds one row per file type within a list, with a count and a combined size in
            ' megabytes.
            tablesAndQueries.Add("ListFileTypesTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [File Type] nVarchar(255), [Count] Int, [Total Size (in MB)] Float")
            ' [Account Type] allows only 25 characters, narrower than the 255 used in the
            ' effective-permissions tables. [Group Members] is capped at 700.
            tablesAndQueries.Add("ListPermissionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255),[Account Type] nVarchar(25), [Groups/Users] nVarchar(255),[Display Name] nVarchar(255),[Full Name] nVarchar(255),[Designation] nVarchar(255),[Company Name] nVarchar(255), [Description] nVarchar(1500), [Group Owner] nVarchar(300),[Permission Levels] nVarchar(2500),[Group Members] nVarchar(700)")
            ' [Number of Attachments] is text and [Attachments] is Int, so values must be written
            ' to the column whose type matches them.
            tablesAndQueries.Add("ListItemsSummaryTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Item URL] nVarchar(255), [Item Name] nVarchar(455), [Created By] nVarchar(255), [Created Date] DateTime, [Modified By] nVarchar(255), [Modified Date] DateTime,[Has Published Version] nVArchar(10), [Content Type] nVArchar(255), [Number of Attachments] nVArchar(255), [Attachments] int, [Size (in MB)] Float")
            tablesAndQueries.Add("ListItemsSecurityTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Item URL] nVarchar(255), [Item Name] nVarchar(455), [Groups/Users] nVarchar(255), [Permission Levels] nVarchar(2500)")
            ' Unlike most list tables, this one has no [Base Template] or [List Name] column. Rows
            ' are identified by web and item URL only.
            tablesAndQueries.Add("ListCheckedOutDocumentsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Created By] nVarchar(255), [Created Date] DateTime, [Size (in MB)] Float, [Checked Out By] nVarchar(255), [Checked Out Date] DateTime, [Check Out Status] nVarchar(255)")
            ' Has no web or list columns at all. Each row is tied to [Item URL], and [Latest
            ' Version] and [Version ID] are Float, so version labels such as 2.1 fit as numbers.
            tablesAndQueries.Add("ListVersionHistoryTable", "[Item URL] nVarchar(2500), [Latest Version] Float, [Number of Versions] Int, [Created By] nVarchar(255), [Created Date] DateTime, [Version ID] Float, [Modified By] nVarchar(255), [Modified Date] DateTime, [Size (in MB)] Float,[Changed Field] nVarchar(2500),[Changed Value] nVarchar(2500)")
            tablesAndQueries.Add("ListWorkflowTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Workflow Template] nVarchar(255), [Workflow Name] nVarchar(255), [Description] nVarchar(2500), [Created Date] DateTime, [Modified Date] DateTime, [Task List] nVarchar(255), [History List] nVarchar(255), [Allow Manual Start] nVarchar(5), [Auto Start Workflow On Item Creation] nVarchar(5), [Auto Start Workflow On Item Change] nVarchar(5), [Permissions] nVarchar(2500)")
            ' Mixes item, workflow and task columns in one row, so a row joins a workflow instance
            ' to one task. Its [Item Name] and [Workflow Status] allow 455 characters.
            tablesAndQueries.Add("ListWorkflowStatusTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255), [List Name] nVarchar(255), [Item URL] nVarchar(255), [Item Name] nVarchar(455), [Workflow Status] nVarchar(455),  [Workflow Name] nVarchar(255), [Initiator] nVarchar(255), [Started On] DateTime,[Last Run] DateTime, [Task Title] nVarchar(2500),[Task Assigned To] nVarchar(255),[Due Date] DateTime, [Task Status] nVarchar(255), [Outcome] nVarchar(2500)")
            tablesAndQueries.Add("ListHitsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List URL] nVarchar(2500) ,[List Name] nVarchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Last Accessed Date] DateTime, [Last Accessed Date Hits] Int")
            ' [Visited Time] is sql_variant, so that column can hold values of different base
            ' types, while [Visited Date] is typed DateTime.
            tablesAndQueries.Add("ListVisitsTable", "[Front-end Web Server] nVarchar(700), [Web URL] nVarchar(2500), [Web Title] nVarchar(255), [List Name] nVarchar(255),[Item URL] nVarchar(2500),[Total Visit Count] Int,[Item Name] nVarchar(255),[Item ID] Int,[Visit Count] Int,[Action] nVarchar(100),[Item Visit URL] nVarchar(2500), [Visited By] nVarchar(255), [Visited Date] DateTime,[Visited Time] sql_variant")
            ' Uses the same permission columns as ListItemsSecurityTable, but keyed by folder name
            ' and folder URL instead of item URL and item name.
            tablesAndQueries.Add("ListFoldersSecurityTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Base Template] nVarchar(255),[List Name] nVarchar(255), [Folder Name] nVarchar(255), [Folder URL] nVarchar(2500), [Groups/Users] nVarchar(255), [Permission Levels] nVarchar(2500)")

            'Pre-set Audit Report DataTable Structures
            tablesAndQueries.Add("ListAuditVisitedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255),[Display Name] nVarchar(255),[Full Name] nVarchar(255),[Designation] nVarchar(255),[Company Name] nVarchar(255)")
            ' This audit layout is repeated word for word under the created, checked-in,
            ' checked-out, deleted and restored keys below. A change to the shared shape has to be
            ' made in every one of those strings.
            tablesAndQueries.Add("ListAuditUpdatedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")

            ' Same as the other audit item tables, plus an [Action] column placed after [List
            ' Name], so this single table can hold events of several kinds.
            tablesAndQueries.Add("ListAuditItemsActionsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255),[Action] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            tablesAndQueries.Add("ListAuditCreatedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            tablesAndQueries.Add("ListAuditCheckedInItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            tablesAndQueries.Add("ListAuditCheckedOutItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            tablesAndQueries.Add("ListAuditDeletedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            tablesAndQueries.Add("ListAuditRestoredItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Item URL] nVarchar(2500),[Item Type] nVarchar(800),[Item Name] nVarchar(800), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' Replaces the single item columns with a source and a destination pair. The URL
            ' columns here allow only 255 characters, against 2500 in the other audit tables.
            tablesAndQueries.Add("ListAuditCopiedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Source URL] nVarchar(255),[Source Item Name] nVarchar(500), [Destination URL] nVarchar(255), [Destination Item Name] nVarchar(500),[Occurred] DateTime, [Performed By] nVarchar(255)")
            ' Holds only the old and new names, with no item URL or item type.
            tablesAndQueries.Add("ListAuditRenamedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Old Name] nVarchar(255), [New Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")
            ' Records the content type name and its group instead of item details.
            tablesAndQueries.Add("ListAuditContentTypesAddedTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255),[List Name] nVarchar(255), [Content Type Name] nVarchar(255), [Group Name] nVarchar(255), [Occurred] DateTime, [Performed By] nVarchar(255)")

            'Site Level Items
            tablesAndQueries.Add("SiteLevelNewlyAddedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Item Name] nVarchar(800), [Created By - User Name] nVarchar(255), [Created By - Display Name] nVarchar(255), [Created Date] DateTime, [Size (in MB)] Float")
            ' Has the same shape as the newly-added table above, with Modified By and Modified
            ' Date in place of Created By and Created Date.
            tablesAndQueries.Add("SiteLevelModifiedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Item Name] nVarchar(800), [Modified By - User Name] nVarchar(255), [Modified By - Display Name] nVarchar(255), [Modified Date] DateTime, [Size (in MB)] Float")
            ' On top of the deletion columns, keeps the creation and last-modification details and
            ' the size, giving twelve columns in all.
            tablesAndQueries.Add("SiteLevelDeletedItemsTable", "[Web URL] nVarchar(2500), [Web Title] nVarchar(255), [Item URL] nVarchar(2500), [Item Name] nVarchar(800), [Deleted By - User Name] nVarchar(255), [Deleted By - Display Name] nVarchar(255), [Deleted Date] DateTime,[Created By - User Name] nVarchar(255),[Created date] DateTime,[Last Modified By - User Name] nVarchar(255),[Last Modified Date] DateTime,[Size (in MB)] Float")

            'List activity report
            tablesAndQueries.Add("ListActivityTable", " [Web URL] nVarchar(2500), [Web Title] nVarchar(1250), [List URL] nVarchar(2500), [List Name] nVarchar(1250), [First Activity Date] DateTime, [First Activity - User Name] nVarchar(1250), [First Activity - Item Name] nVarchar(1250),[First Activity - Item URL] nVarchar(1250),[First Activity - Transaction] nVarchar(1250), [Last Activity Date] DateTime, [Last Activity - User Name] nVarchar(1250), [Last Activity - Item Name] nVarchar(1250),[Last Activity - Item URL] nVarchar(1250),[Last Activity - Transaction] nVarchar(1250)")

            ' The inventory layouts do not begin with [Web URL] and [Web Title]. They begin with
            ' list-level columns, so they do not share the common prefix used by the other list
            ' tables.
            tablesAndQueries.Add("ListInventoryTable", "[List Title] nVarchar(2500),[List URL] nVarchar(2500),[Created Date] DateTime,[Modified Date] DateTime,[Description] nVarchar(2500),[List Template] nVarchar(255),[Base Type] nVarchar(255),[Number of List Items] Int,[Permission Type] nVarchar(2500),[Permission Level] nVarchar(2500),[Groups/Users] nVarchar(2500),[File Type] nVarchar(2500),[Number of Columns] Int")
            ' [List Item ID] and [Version] are stored as nVarchar(255) rather than as numbers.
            ' Sorting or filtering on them in SQL therefore compares text, not numbers.
            tablesAndQueries.Add("ListItemInventoryTable", "[List Name] nVarchar(2500),[List Item URL] nVarchar(2500),[List Item ID] nVarchar(255) ,[List Item Title] nVarchar(255),[Author] nVarchar(255),[Created Date] DateTime,[Editor] nVarchar(255),[Modified Date] DateTime,[Permission Type] nVarchar(2500),[Permission Level] nVarchar(2500),[Groups/Users] nVarchar(2500),[File Directory] nVarchar(2500),[File Type] nVarchar(255),[Version] nVarchar(255) ,[File Size (in MB)] Float")

            ' Extends the audit columns with [Event Name], [Event Data] and [Performed By ID].
            ' Most of its text columns allow 1250 characters.
            tablesAndQueries.Add("ListAuditCustomEventsTable", " [Web URL] nVarchar(2500), [Web Title] nVarchar(1250), [List Name] nVarchar(1250), [Item URL] nVarchar(1250), [Item Type] nVarchar(1250), [Item Name] nVarchar(1250), [Event Name] nVarchar(2500), [Event Data] nVarchar(2500),[Occurred] DateTime, [Performed By] nVarchar(1250),[Performed By ID] nVarchar(1250)")

            ' Or evaluates both sides, so Common.GReportName is read even when reportName already
            ' matches. Both comparisons are exact string equality with the report title.
            If reportName = "List Item Metadata" Or Common.GReportName = "List Item Metadata" Then
            End If

        Catch ex As Exception
            ' Only the exception message is logged, not its type or stack. The function then falls
            ' through and returns the partly filled table instead of passing the exception on.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListTablesAndQueries()", ex.Message)
        End Try

        ' Always returns a Hashtable, never Nothing. After a failure it may hold fewer entries
        ' than listed above.
        Return tablesAndQueries
    End Function

    ''' <summary>
    ''' Returns the catalogue for web-application, site-collection and farm-level reports. It is
    ''' built the same way as the list catalogue: a fresh table per call, one Try block around all
    ''' the Add calls, and the partial result returned on failure.
    ''' </summary>
    Private Shared Function WebApplicationTablesAndQueries(Optional ByVal url As String = "") As Hashtable
        ' A separate instance on each call, so the web-application and list catalogues never share
        ' entries even if both are merged later.
        Dim tablesAndQueries As New Hashtable

        ' As in the list catalogue, a repeated key here would stop every later Add and leave only
        ' a log entry.
        Try
            ' [Version] and [Port Number] are Int. [Content Databases] is one text column of up to
            ' 2500 characters next to the numeric count [Number of Content Databases].
            tablesAndQueries.Add("WebApplicationSummaryTable", "[Web Application] nVarchar(255), [Version] Int, [Host Name] nVarchar(255), [Port Number] Int, [Zone] nVarchar(10), [Allow Anonymous] nVarchar(5), [Authentication Mode] nVarchar(255), [Authentication Provider] nVarchar(10), [Use Secure Sockets Layer] nVarchar(5), [Application Pool Name] nVarchar(255), [Application Pool Status] nVarchar(255), [Identity Type] nVarchar(255), [User Name] nVarchar(255), [Number of Content Databases] Int, [Content Databases] nVarchar(2500)")
            ' Has four DateTime columns for creation and last-modified times, Int counts for
            ' sub-webs, users, groups and alerts, and an Int retention period next to a
            ' five-character trimming flag.
            tablesAndQueries.Add("WebApplicationSiteCollectionSummaryTable", "[Web Application] nVarchar(255), [Site Collection URL] nVarchar(2500), [Created Date] DateTime, [Last Item Modified Date] DateTime, [Last Content Modified Date] DateTime, [Last Security Modified Date] DateTime, [Primary Owner Name] nVarchar(255), [Primary Owner Display Name] nVarchar(255), [Primary Owner E-Mail] nVarchar(255), [Secondary Owner Name] nVarchar(255), [Secondary Owner Display Name] nVarchar(255), [Secondary Owner E-Mail] nVarchar(255), [Number of sub-webs] Int, [Number of Users] Int, [Number of Groups] Int, [Number of Alerts] Int, [Automatically Trim the Audit Log] nVarchar(5), [Audit Log Trimming Retention Period] int, [Content Database Name] nVarchar(2500)")
            ' Storage maximum, used and warning levels are Float in megabytes. The read and write
            ' lock flags are five-character text.
            tablesAndQueries.Add("WebApplicationSiteCollectionQuotaAndLocksTable", "[Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Owner Login Name] nVarchar(255), [Quota Template] nVarchar(255), [Storage Maximum Level (in MB)] Float, [Current Storage Used (in MB)] Float, [Storage Warning Level (in MB)] Float, [Read Locked] nVarchar(5), [Write Locked] nVarchar(5)")
            tablesAndQueries.Add("WebApplicationUseConfirmationAndDeletionTable", "[Web Application] nVarchar(255), [Send Unused Site Collection E-Mail Notification] nVarchar(5), [Send Notifications After (in days)] Int, [Unconfirmed Site Collection Deletion Enabled] nVarchar(5), [Number of Notifications Before Deletion] Int")
            tablesAndQueries.Add("WebApplicationSelfServiceSiteManagementTable", "[Web Application] nVarchar(255), [Self Service Site Creation Enabled] nVarchar(5), [Require Secondary Contact] nVarchar(5)")
            ' Sizes and limits use Float or Int, with units given in the column names (MB, mins,
            ' days, percentage). All switches are five-character text.
            tablesAndQueries.Add("WebApplicationGeneralSettingsTable", "[Web Application] nVarchar(255), [Default Time Zone] nVarchar(2500), [Default Quota Template] nVarchar(255), [Presence Enabled] nVarchar(5), [Maximum Upload Size (in MB)] Float, [Alerts Enabled] nVarchar(5), [Alerts Limited] nVarchar(5), [Maximum Alerts] Int, [RSS Feeds Enabled] nVarchar(5), [Blog API Enabled] nVarchar(5), [Blog API Authentication Enabled] nVarchar(5), [Security Validation Enabled] nVarchar(5), [Security Validation Expires] nVarchar(5), [Security Validation Timeout (in mins)] Int, [Send Login Credentials By E-Mail] nVarchar(5), [Event Handlers Enabled] nVarchar(5), [Delete Log Entries] nVarchar(5), [Log Retention Period (in days)] Int, [Recycle Bin Enabled] nVarchar(5), [Recycle Bin Cleanup Enabled] nVarchar(5), [Recycle Bin Retention Period (in days)] Int, [Second Stage Recycle Bin Quota (in percentage)] Int")
            tablesAndQueries.Add("WebApplicationEmailSettingsTable", "[Web Application] nVarchar(255), [From Address] nVarchar(255), [Reply To Address] nVarchar(255), [Outbound SMTP Server] nVarchar(255)")
            ' [Exists In Farm] and [Attached To Farm] allow 10 characters, wider than the 5 used
            ' by the flags elsewhere in this catalogue.
            tablesAndQueries.Add("WebApplicationContentDatabaseTable", "[Web Application] nVarchar(255), [Database Name] nVarchar(255), [Database Status] nVarchar(25), [Database Server] nVarchar(255), [Exists In Farm] nVarchar(10),[Attached To Farm] nVarchar(10),[Current Number of Sites] Int, [Site Level Warning] Int, [Maximum Number of Sites] Int, [Disk Size Required For Backup (in MB)] Float")
            tablesAndQueries.Add("WebApplicationDataRetrievalSettingsTable", "[Web Application] nVarchar(255), [Inherit Central Administration Application Settings] nVarchar(5), [Data Retrieval Services] nVarchar(2500), [Limit Response Size (in KB)] Float, [Data Source Time-out (in secs)] Int, [Services Enabled] nVarchar(5), [Update Support Enabled] nVarchar(5)")
            tablesAndQueries.Add("WebApplicationWebPartPagesSecurityTable", "[Web Application] nVarchar(255), [Allow Web Parts To Communicate] nVarchar(5), [Allow Access To Web Part Catalog] nVarchar(5), [Allow Contributors To Edit Scriptable Web Parts] nVarchar(5)")
            tablesAndQueries.Add("WebApplicationUserPermissionsTable", "[Web Application] nVarchar(255), [User Permissions] nVarchar(2500)")
            ' Holds one row per page visit, with the front-end server, user, client address and a
            ' DateTime visit time.
            tablesAndQueries.Add("WebApplicationPageVisitsTable", "[Front-end Web Server] nVarchar(700), [Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Page URL] nVarchar(2500), [User] nVarchar(255), [Client IP Address] nVarchar(255), [Visited Date] DateTime")
            tablesAndQueries.Add("WebApplicationSiteCollectionWorkflowTemplatesTable", "[Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Workflow Template Name] nVarchar(255), [Description] nVarchar(2500), [Associations] Int,[In Progress] Int")
            tablesAndQueries.Add("WebApplicationSiteCollectionAdministratorsTable", "[Web Application] nVarchar(255), [Site Collection URL] nVarchar(2500), [Created Date] DateTime, [Admin Type] nVarchar(10), [Admin Name] nVarchar(255), [Admin Login Name] nVarchar(255), [Admin E-Mail] nVarchar(255)")
            tablesAndQueries.Add("WebApplicationFeaturesTable", "[Web Application] nVarchar(255), [Feature Name] nVarchar(255), [Feature Folder Name] nVarchar(255), [Description] nVarchar(2500), [Action Dependency Feature] nVarchar(255), [Hidden] nVarchar(5),[Scope] nVarchar (255),[Version] nVarchar(10)")
            tablesAndQueries.Add("WebApplicationSiteCollectionFeaturesTable", "[Web Application] nVarchar(255), [Site URL] nVarchar(2500), [Feature Name] nVarchar(255), [Feature Folder Name] nVarchar(255), [Description] nVarchar(2500), [Action Dependency Feature] nVarchar(255), [Hidden] nVarchar(5),[Scope] nVarchar (255),[Version] nVarchar(10)")
            ' [Web Application] here allows 500 characters, twice the 255 used in most other
            ' web-application tables. Each blocked type value is limited to 50 characters.
            tablesAndQueries.Add("WebApplicationBlockedFileTypesTable", "[Web Application] nVarchar(500), [Blocked File Types] nVarchar(50)")
            ' The daily time window is kept as text of up to 15 characters. The unthrottled start
            ' time is split into separate hour and minute Int columns with an Int duration.
            tablesAndQueries.Add("WebApplicationResourceThrottlingSettingsTable", "[Web Application] nVarchar(255), [List View Threshold] int , [Object Model Override] nVarchar(10) , [List View Threshold for Auditors and Administrators] int , [List View Lookup Threshold] int , [Daily Time Window for Large Queries] nVarchar(15), [Daily Unthrottled Operations Hour] int,[Daily Unthrottled Operations Minute] int, [Daily Unthrottled Operations Duration] int, [Maximum Unique Permissions Per List] int, [Change Log Retention Period] int")
            ' These keys and the ones after them do not start with WebApplication, so code that
            ' picks tables by that prefix would miss them. They are found only by their exact key.
            tablesAndQueries.Add("SPDSettingsTableWebApplicationLevel", "[Web Application] nVarchar(500), [Allow SharePoint Designer to be used in this Web Application] nVarchar(5) , [Allow Site Collection Administrators to Detach Pages from the Site Template] nVarchar(5) , [Allow Site Collection Administrators to Customize Master Pages and Layout Pages] nVarchar(5), [Allow Site Collection Administrators to see the URL Structure of their Web Site] nVarchar(5)")
            tablesAndQueries.Add("SPDSettingsTableSiteCollectionLevel", "[Web Application] nVarchar(500), [Site Collection URL] nVarchar(500), [Allow Site Owners and Designers to use SharePoint Designer in this Site Collection] nVarchar(10),[Allow Site Owners and Designers to Detach Pages from the Site Definition] nVarchar(10), [Allow Site Owners and Designers to Customize Master Pages and Layout Pages] nVarchar(10), [Allow Site Owners and Designers to See the Hidden URL structure of their Web Site] nVarchar(10)")
            ' This layout and AlternateAccessExternalResourceTable on the next line have identical
            ' columns, with every column allowing 500 characters.
            tablesAndQueries.Add("AlternateAccessMappingsTable", "[Web Application] nVarchar(500),[Internal URL] nVarchar(500), [URL Zone] nVarchar(500), [Public URL for Zone] nVarchar(500)")
            tablesAndQueries.Add("AlternateAccessExternalResourceTable", "[Web Application] nVarchar(500),[Internal URL] nVarchar(500), [URL Zone] nVarchar(500), [Public URL for Zone] nVarchar(500)")
            ' Holds one row per web application and zone. It repeats [Allow Anonymous] and
            ' [Authentication Mode] from the summary table above and adds the client-integration
            ' and Kerberos flags.
            tablesAndQueries.Add("AuthenticationProvidersTable", "[Web Application] nVarchar(500),[Zone] nVarchar(500),[Allow Anonymous] nVarchar(5),[Authentication Mode] nVarchar(255),[Allow Client Object Model Requires Use RemoteAPIs Permission] nVarchar(5),[Enable Client Integration] nVarchar(5),[Disable Kerberos] nVarchar(5),[Allow Use Basic Authentication] nVarchar(5)")
            ' This farm-wide table is the only one in this function without a [Web Application]
            ' column.
            tablesAndQueries.Add("FarmFeaturesTable", "[Feature Name] nVarchar(255),[Feature Folder Name] nVarchar(255),[Description] nVarchar(2500),[Action Dependency Feature] nVarchar(255),[Hidden] nVarchar(5),[Version] nVarchar(10)")
            ' The two resource usage figures are stored as text, not numbers.
            tablesAndQueries.Add("SandBoxedSolutionsTable", "[Web Application] nVarchar(500),[Site Collection URL] nVarchar(500),[Solution Name] nVarchar(255),[Solution Id] nVarchar(255),[Solution Status] nVarchar(255),[Total Average Resource Usage(Last 14 days)] nVarchar(255),[Total Current Resource Usage(Today)] nVarchar(255)")
            ' Uses Varchar instead of nVarchar, so these text columns are non-Unicode, unlike the
            ' rest of this catalogue.
            tablesAndQueries.Add("WebApplicationManagedPathTable", "[Web Application] Varchar(255), [Number of Managed Paths] Int, [Managed Path Name] Varchar(255), [Managed Path Type] Varchar(255)")


        Catch ex As Exception
            ' Logs Err.Description, the Visual Basic Err object that a Catch block fills from the
            ' caught exception, rather than ex.Message as in the list catalogue.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "WebApplicationTablesAndQueries()", Err.Description)
        End Try

        ' Returns the table even after a failure, so callers get every entry added before the
        ' failing Add.
        Return tablesAndQueries
    End Function


End Class
