' Defines the column layouts used by the partial DataTableOperations class for task report
' settings, export and delivery settings, run history, launch settings and audit settings. The
' first five shared methods each add a fixed, ordered set of typed columns to a DataTable supplied
' by the caller, who then fills rows using those column names. The methods share no state. The
' caller's table object is changed in place, so each method needs a table that does not already
' hold its column names, because DataColumnCollection.Add throws DuplicateNameException on a
' repeated name. Two further builders are compiled only when the DUPLICATE_COPY constant is
' defined. They return a Hashtable that maps table names to SQL Server column-definition strings
' for site and list audit data.
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports System.Net.Mail
Imports Pelvera.Office.Application
Partial Public Class DataTableOperations
#Region "Method to get Task Report Settings fields"

    ''' <summary>
    ''' Adds 16 String columns that describe one scheduled report task. Column order sets each
    ''' ordinal, so "Task Name" is column 0, "Criteria" is 5 and "Start Date" is 14. Code that reads
    ''' or fills rows by position relies on that order. The table is passed ByRef but never
    ''' reassigned, so the caller's own object receives the columns. No Return statement runs, so
    ''' the function yields the Boolean default, False. A Nothing table raises
    ''' NullReferenceException on the first Add.
    ''' </summary>
    Public Shared Function GetTaskReportSettingsFields(ByRef dReportSettingsTable As DataTable) As Boolean
        ' Passing System.Type.GetType("System.String") amounts to GetType(String). Values of other
        ' types stored in these columns are kept as their string form, so numbers and dates must
        ' be parsed back when read.
        dReportSettingsTable.Columns.Add("Task Name", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Report Name", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("URL", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Scope", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("List Template", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Criteria", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Group By", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Metadata Settings", System.Type.GetType("System.String"))
        ' "Name" sits next to "Metadata Settings" here and also in the history layout, so a value
        ' can move between the two tables under the same column name.
        dReportSettingsTable.Columns.Add("Name", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Header Name Masks", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Accounts", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("Collect Data For", System.Type.GetType("System.String"))
        ' "Days" is a String in this layout but an Int32 in GetTasksHistoryFields. Copying "7"
        ' across stores the number 7, while a non-numeric text such as "all" fails to store in the
        ' Int32 column.
        dReportSettingsTable.Columns.Add("Days", System.Type.GetType("System.String"))
        ' The "IsDeliverReport" column name also appears in the export and history layouts, where
        ' it is likewise a String column, so one flag value can be carried through all three
        ' tables.
        dReportSettingsTable.Columns.Add("IsDeliverReport", System.Type.GetType("System.String"))
        ' This line must come after "Criteria" is added. Columns("Criteria") returns Nothing for
        ' an unknown name, and setting AllowDBNull on Nothing throws, so moving this line above
        ' the Add would break the method.
        dReportSettingsTable.Columns("Criteria").AllowDBNull = True
        ' "Start Date" and "End Date" are appended after the nullable setting and are held as
        ' text. Date ordering or arithmetic on them needs parsing first.
        dReportSettingsTable.Columns.Add("Start Date", System.Type.GetType("System.String"))
        dReportSettingsTable.Columns.Add("End Date", System.Type.GetType("System.String"))

    End Function
#End Region

#Region "Method to get Report Export Settings"
    ''' <summary>
    ''' Adds 19 String columns for where and how a task's report is delivered: file export,
    ''' publishing, e-mail and zipping. "Task Name" and "Report Name" come first, in the same
    ''' positions as in the settings layout, so rows from both tables can be matched on those two
    ''' names. As with the other builders, the table is changed in place and the Boolean result is
    ''' left at its default, False.
    ''' </summary>
    Public Shared Function GetTaskReportExportSettingsFields(ByRef dExportTable As DataTable) As Boolean
        dExportTable.Columns.Add("Task Name", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Report Name", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Delivery Options", System.Type.GetType("System.String"))
        ' Export path and format are plain strings. Nothing here checks that the path exists or
        ' that the format is recognised, so checks of that kind fall to whoever fills or reads the
        ' row.
        dExportTable.Columns.Add("Export Path", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Export Format", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("IsDeliverReport", System.Type.GetType("System.String"))
        ' The publish columns mirror the export pair. The history layout records them under
        ' past-tense names ("Published Path", "Published Format", "Published Option"), so copying
        ' between the tables needs an explicit name mapping.
        dExportTable.Columns.Add("Publish Path", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Publish Format", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Publish Option", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("File Options", System.Type.GetType("System.String"))
        ' "File Name Mask" and "Header Name Masks" are stored as raw text, and this method gives
        ' them no format rules.
        dExportTable.Columns.Add("File Name Mask", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Header Name Masks", System.Type.GetType("System.String"))
        ' The SMTP server, sender, recipients, subject and body are all free text. Nothing here
        ' validates an address, so a malformed one passes this layout unchanged.
        dExportTable.Columns.Add("SMTP Server Name", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Email Sender Address", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Email Outbound Address", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Email Subject", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Email Body Text", System.Type.GetType("System.String"))
        dExportTable.Columns.Add("Email Attachment Format", System.Type.GetType("System.String"))
        ' "Zip Status" is the last column, at ordinal 18, and is a String like all the others in
        ' this table.
        dExportTable.Columns.Add("Zip Status", System.Type.GetType("System.String"))

    End Function
#End Region

#Region "Method to Get Task Report History Fields"

    ''' <summary>
    ''' Adds 30 columns for one row per task run. Unlike the other layouts, it mixes types: "Start
    ''' Time" and "End Time" are DateTime, "Days" is Int32, and the rest are String. Values put into
    ''' the typed columns must convert to those types, or the store fails. The Boolean result is
    ''' left at its default, False.
    ''' </summary>
    Public Shared Function GetTasksHistoryFields(ByRef dHistoryTable As DataTable) As Boolean
        dHistoryTable.Columns.Add("Task Name", System.Type.GetType("System.String"))
        ' Because these two columns are DateTime, sorting or filtering a DataView on them orders
        ' by real time. String columns such as "Start Date" would sort as text instead.
        dHistoryTable.Columns.Add("Start Time", System.Type.GetType("System.DateTime"))
        dHistoryTable.Columns.Add("End Time", System.Type.GetType("System.DateTime"))
        dHistoryTable.Columns.Add("Log File Path", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Report Name", System.Type.GetType("System.String"))
        ' The columns from "Report Name" to "Scope" repeat the report-settings names, so a run row
        ' can copy those values straight from the task's settings row by name.
        dHistoryTable.Columns.Add("URL", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Scope", System.Type.GetType("System.String"))
        ' These history columns use past-tense names ("Exported Path", "Exported Format") where
        ' the export layout uses "Export Path" and "Export Format", so copying by name across the
        ' two tables does not line them up on its own.
        dHistoryTable.Columns.Add("Exported Path", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Exported Format", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Accounts", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Metadata Settings", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Name", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("IsDeliverReport", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Published Path", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Published Format", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Email Outbound Address", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Email Attachment Format", System.Type.GetType("System.String"))
        ' "Printer Name" has no matching column in the settings or export layouts shown here.
        dHistoryTable.Columns.Add("Printer Name", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Published Option", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("List Template", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Criteria", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Group By", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Collect Data For", System.Type.GetType("System.String"))
        ' Int32 here, so a run copied from a settings row whose "Days" text is "30" stores 30. An
        ' empty string cannot be stored in this column, while DBNull can.
        dHistoryTable.Columns.Add("Days", System.Type.GetType("System.Int32"))
        ' "Report Status" and "Task Status" are separate text columns, so one run can record an
        ' outcome for the report apart from the outcome of the task as a whole.
        dHistoryTable.Columns.Add("Report Status", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Task Status", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Run As User", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("Database Name", System.Type.GetType("System.String"))
        ' "Start Date" and "End Date" stay String here, the same as in the settings layout, while
        ' "Start Time" and "End Time" above are DateTime. The two pairs are not interchangeable in
        ' sorting or filtering.
        dHistoryTable.Columns.Add("Start Date", System.Type.GetType("System.String"))
        dHistoryTable.Columns.Add("End Date", System.Type.GetType("System.String"))
    End Function
#End Region

#Region "Method to Get Registry Settings"

    ''' <summary>
    ''' Adds a single Int32 column, "Show Recent Tasks". The row holds a whole number, and text such
    ''' as "yes" fails to store. The Boolean result is left at its default, False.
    ''' </summary>
    Public Shared Function ApplicationLaunchSettingsFields(ByRef dTable As DataTable) As Boolean
        dTable.Columns.Add("Show Recent Tasks", System.Type.GetType("System.Int32"))
    End Function
#End Region

#Region "GetAuditSettingsFields"
    ''' <summary>
    ''' Adds one String column, "Url". DataTable lookups by column name ignore case when only one
    ''' name matches, so Columns("URL") also finds it. The Boolean result is left at its default,
    ''' False.
    ''' </summary>
    Public Shared Function GetAuditSettingsFields(ByRef dTable As DataTable) As Boolean
        dTable.Columns.Add("Url", System.Type.GetType("System.String"))
    End Function
#End Region

#Region "Method to get Site Audit Tables and Queries"
    ' Another copy of SiteTablesAndQueries; the one built is in DataTableOperations.SiteTables.vb.
#If DUPLICATE_COPY Then
    ''' <summary>
    ''' Builds 35 entries, each keyed by a table name, with a value that lists bracketed column
    ''' names and SQL Server types in the comma-separated form used inside CREATE TABLE parentheses.
    ''' It reads nothing and changes no shared state, so each call returns a new Hashtable. This
    ''' code is compiled only when the DUPLICATE_COPY conditional-compilation constant is defined.
    ''' </summary>
    Private Shared Function SiteTablesAndQueries() As Hashtable

        ' The Hashtable is created before the Try block so that it can still be returned after a
        ' failure. Hashtable enumeration does not follow insertion order, so callers must look
        ' entries up by key rather than loop over them expecting this sequence.
        Dim theSiteSchemasHtbl As New Hashtable()

        ' Hashtable.Add throws ArgumentException if a key is already present. Any such failure
        ' jumps to the Catch block, and the entries added before the failing line stay in the
        ' table.
        Try

            ' Keys are compared case-sensitively by the default Hashtable comparer, so
            ' "SiteSummaryTable" and "sitesummarytable" would be separate entries. Bracketed names
            ' let columns such as "Web Size (in MB)" keep their spaces and parentheses in SQL.
            theSiteSchemasHtbl.Add("SiteSummaryTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Author] Varchar(255), [Created Date] DateTime, [Last Item Modified Date] DateTime,[Web Size (in MB)] Float,[Number of sub-webs] Int, [Number of Users] Int, [Number of Groups] Int, [Number of Lists] Int, [Number of Alerts] Int, [Number of Content Types] Int, [Number of Site Columns] Int")
            theSiteSchemasHtbl.Add("SiteSettingsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Description] nVarchar(2500), [Time Zone] nVarchar(2500), [Theme] Varchar(255), [Template] Varchar(255), [Quick Launch Enabled] Varchar(5), [Tree View Enabled] Varchar(5), [RSS Enabled] Varchar(5), [Master Page Reference Enabled] Varchar(250),[Master Page URL] Varchar(250)")
            theSiteSchemasHtbl.Add("SiteSecurityTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Allow Anonymous Access] Varchar(5), [Anonymous State] Varchar(255), [Allow Unsafe Updates] Varchar(5), [Authentication Mode] Varchar(255), [Has External Security Provider] Varchar(5), [Inherits Role Assignments] Varchar(5), [Inherits Role Definitions] Varchar(5), [Request Access Enabled] Varchar(5), [Request Access E-Mail] Varchar(255)")
            ' identity(1,1) makes SQL Server number [id] from 1 upward in steps of 1. Rows
            ' inserted into this table therefore leave [id] out and supply only [URL] and
            ' [AbsoluteUrl]. The key and definition text are identical to the "ListOfURL" entry in
            ' ListTablesAndQueries.
            theSiteSchemasHtbl.Add("ListOfURL", " [id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)")
            ' These two hit-count definitions use short, unspaced column names such as [TotalHits]
            ' and [rdate]. Most other entries use spaced display names.
            theSiteSchemasHtbl.Add("UsageHitsTable", "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer,[Last31DayHits] integer")
            theSiteSchemasHtbl.Add("UsersTotalHitsTable", "[URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer")
            ' The page, visitor, usage and summary hit tables share the trailing columns [Total
            ' Hits], [Last 31 day hits], [Recent Day] and [Recent Day Hits], so their rows hold
            ' the same counters at different levels of detail.
            theSiteSchemasHtbl.Add("PageHitsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [File URL] nVarchar(2500), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            theSiteSchemasHtbl.Add("SiteVisitorsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [User] Varchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            theSiteSchemasHtbl.Add("SiteUsageTempTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            theSiteSchemasHtbl.Add("SiteHitsSummaryTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int")
            theSiteSchemasHtbl.Add("SiteContentTypesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Content Type] Varchar(255), [Description] nVarchar(2500), [Group] Varchar(255), [Document Template] Varchar(255), [Document Template URL] Varchar(255), [Read Only] Varchar(5)")
            theSiteSchemasHtbl.Add("SitePermissionLevelsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Permission Level] Varchar(255), [Description] nVarchar(2500), [Permissions] nVarchar(2500)")
            theSiteSchemasHtbl.Add("SitePermissionsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[Unique] varchar(10),[Unique Ancestor] varchar(255), [Groups/Users] Varchar(255), [Account Type] Varchar(20), [Description] nVarchar(2500), [Group Owner] Varchar(255), [Permission Levels] nVarchar(2500), [Members] nVarchar(2500)")
            ' [Alert Time] is sql_variant, so SQL Server stores whatever base type each inserted
            ' value has. Code that reads it back must check the runtime type of each value.
            theSiteSchemasHtbl.Add("SiteAlertsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(455),[List URL] nVarchar(2500), [Alert Title] Varchar(455), [Alert Type] Varchar(455), [Alert Frequency] Varchar (255),[Alert Filter] varchar(2500),[Alert Day] Varchar(250),[Alert Time] sql_variant,[Owner] Varchar(455),[Set for] Varchar(255),[List Name] Varchar(455),[Item Name] Varchar(455), [Delivery Method(s)] nVarchar(25), [Email Recipient] Varchar(1500),[Alert Status] Varchar(255)")
            theSiteSchemasHtbl.Add("ListTemplatesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [List Template] Varchar(255), [Internal Name] Varchar(255), [Description] nVarchar(2500), [Document Template] Varchar(255), [Type] Varchar(255), [Base Type] Varchar(255), [Category Type] Varchar(255), [On Quick Launch] Varchar(5), [Is Custom Template] Varchar(255)")
            theSiteSchemasHtbl.Add("WebPartsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Web Part Title] Varchar(255), [Web Part Name] Varchar(255), [Parent Folder] nVarchar(2500), [Author] Varchar(255), [Created Date] DateTime, [Last Modified By] Varchar(255), [Last Modified Date] DateTime, [Size (in KB)] Float")
            theSiteSchemasHtbl.Add("WebPagesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Web Page Title] Varchar(255), [Web Page URL] nVarchar(2500), [Author] Varchar(255), [Created On] DateTime, [Last Modified] DateTime, [Page Size (in KB)] Float, [Total Size (in KB)] Float, [Web Part Title] nVarchar(2500)")
            ' [ID] and the user ID columns here are Varchar rather than numeric, so identifiers
            ' are kept exactly as supplied, leading zeros included. [Size (in MB)] uses Double,
            ' while most size columns elsewhere use Float.
            theSiteSchemasHtbl.Add("RecycleBinSummaryTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Number of Items] Int, [ID] Varchar(100), [Item Name] Varchar(2500), [Item Type] Varchar(255), [Original Location] Varchar(2500), [Deleted Date] DateTime, [Deleted By] Varchar(255),  [Deleted By ID] Varchar(10),  [Deleted By Email] Varchar(100), [Created By] Varchar(255), [Created By ID] Varchar(10), [Created By Email] Varchar(100), [Size (in MB)] Double")
            theSiteSchemasHtbl.Add("WebPartsUtilizationTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Web Part Title] Varchar(255), [Web Part Name] Varchar(255),[Size (in KB)] Float, [Web Page Title] Varchar(255), [Web Page URL] nVarchar(2500)")
            theSiteSchemasHtbl.Add("SiteGroupsandUsersTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Group Name] Varchar(255), [Account Type] Varchar(20), [Inherits Permission] Varchar(10), [View Membership] Varchar(20), [Edit Membership] Varchar(20), [Join/Leave Group] Varchar(5), [Auto Accept] Varchar(5), [Permission Levels] nVarchar(2500)")
            theSiteSchemasHtbl.Add("SiteColumnsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Column Name] Varchar(255), [Type Internal Name] Varchar(255), [Type Display Name] Varchar(255), [Group] Varchar(255), [Description] nVarchar(2500), [Required] Varchar(255)")
            ' The SiteAudit entries share the closing pair [Occurred] DateTime and [Performed By],
            ' so each audited event records when it happened and who performed it.
            theSiteSchemasHtbl.Add("SiteAuditPageVisitsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Page URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditDeletedSitesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Deleted Site] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditDeletedListsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Deleted List] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditSearchTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Query] nVarchar(2500), [Search Scope] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditGroupCreatedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Group Name] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditGroupDeletedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Group ID] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditGroupMemberChangesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[Action Performed]  Varchar(255),[User Name] Varchar(255),[Group Name] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditPermissionInheritanceChangedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Event Name] Varchar(255),[URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditPermissionsChangedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [URL] nVarchar(2500), [Groups/Users] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditPermissionLevelAddedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [URL] nVarchar(2500), [Permission Level] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            ' [Base Permissions] is nVarchar(4000), which is the widest length SQL Server allows
            ' for nvarchar short of MAX.
            theSiteSchemasHtbl.Add("SiteAuditPermissionLevelModifiedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [URL] nVarchar(2500), [Permission Level] Varchar(255),[Base Permissions] nVarchar(4000), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteAuditPermissionLevelDeletedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [URL] nVarchar(2500), [Permission Level ID] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theSiteSchemasHtbl.Add("SiteFeaturesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Feature Name] Varchar(255), [Feature Folder Name] Varchar(255), [Description] nVarchar(2500), [Action Dependency Feature] Varchar(255), [Hidden] Varchar(5)")
            ' SiteActivityTable records a first and a last activity for each site, each with its
            ' date, user name and transaction. The Varchar(1250) widths are larger than the 255
            ' used for most text columns.
            theSiteSchemasHtbl.Add("SiteActivityTable", "[Web URL] nVarchar(2500),[Web Title] Varchar(1250),[First Activity Date] DateTime,[First Activity - User Name] Varchar(1250),[First Activity - Transaction] Varchar(1250), [Last Activity Date] DateTime, [Last Activity - User Name] Varchar(1250), [Last Activity - Transaction] Varchar(1250)")

        Catch

            ' A Catch with no variable still fills the VB Err object, so Err.Description carries
            ' the exception message. The class and method names are passed as plain strings to
            ' identify where the failure happened.
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "SiteTablesAndQueries()", Err.Description)

        End Try

        ' On success the table holds all 35 entries. After a failure it holds only those added
        ' before it, so if the fifth Add threw, the result would have four entries and lookups of
        ' later keys would return Nothing.
        Return theSiteSchemasHtbl

    End Function
#End If
#End Region

#Region "Method to get List Audit Tables and Queries"
    ' Another copy of ListTablesAndQueries; the one built is in DataTableOperations.ListAndWebAppTables.vb.
#If DUPLICATE_COPY Then
    ''' <summary>
    ''' Builds 30 list-level entries in the same key-to-column-definition form as the site builder,
    ''' compiled only under DUPLICATE_COPY. Each call returns a new Hashtable, and the method shares
    ''' no state.
    ''' </summary>
    Private Shared Function ListTablesAndQueries() As Hashtable

        Dim theListSchemasHtbl As New Hashtable()
        ' The same partial-result rule holds here: an Add that throws ends the filling, and only
        ' the earlier entries are returned.
        Try
            ' List entries mostly start with [Web URL], [Web Title], [Base Template] and [List
            ' Name], so rows from different list tables can be grouped by site and list.
            theListSchemasHtbl.Add("ListSummaryTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Number of Folders] Int, [Number of Items] Int, [List Size (in MB)] Float, [Number of Users] Int, [Number of Columns] Int, [Author] Varchar(255), [Created Date] DateTime, [Last Modified Date] DateTime, [Last Item Deleted Date] DateTime")
            theListSchemasHtbl.Add("ListItemsSummaryTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Item URL] Varchar(255), [Item Name] Varchar(455), [Created By] Varchar(255), [Created Date] DateTime, [Modified By] Varchar(255), [Modified Date] DateTime, [Size (in MB)] Float")

            theListSchemasHtbl.Add("ListGeneralSettingsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Description] nVarchar(2500), [Attachments Enabled] Varchar(5), [On Quick Launch Bar] Varchar(5), [Permission Inheritance] Varchar(5), [Versioning Enabled] Varchar(5), [Minor Versions Enabled] Varchar(5), [Folder Creation Enabled] Varchar(5), [RSS Enabled] Varchar(5),[EMail Enabled] nVarchar(10), [Major Version Limit] Int, [Major With Minor Version Limit] Int, [Unique Role Assignments] Varchar(5), [Force Check Out] Varchar(5), [Allow Content Types] Varchar(5), [Allow Everyone To View Items] Varchar(5)")
            ' Definition identical to the site builder's "ListOfURL", including the leading space
            ' and the identity(1,1) [id] column numbered from 1.
            theListSchemasHtbl.Add("ListOfURL", " [id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)")
            theListSchemasHtbl.Add("ListViewsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [View Name] Varchar(255), [View Type] Varchar(255), [Default View] Varchar(5)")
            theListSchemasHtbl.Add("ListColumnsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Column Source] Varchar(255), [Column Name] Varchar(255), [Type] Varchar(255), [Description] nVarchar(2500), [Required] Varchar(5)")
            theListSchemasHtbl.Add("ListFileTypesTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [File Type] Varchar(255), [Count] Int")
            theListSchemasHtbl.Add("ListPermissionsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Groups/Users] Varchar(255), [Permission Levels] nVarchar(2500)")
            theListSchemasHtbl.Add("ListItemsSecurityTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Item URL] Varchar(255), [Item Name] Varchar(455), [Groups/Users] Varchar(255), [Permission Levels] nVarchar(2500)")
            theListSchemasHtbl.Add("ListFoldersSecurityTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255),[List Name] Varchar(255), [Folder Name] Varchar(255), [Folder URL] nVarchar(2500), [Groups/Users] Varchar(255), [Permission Levels] nVarchar(2500)")
            theListSchemasHtbl.Add("ListCheckedOutDocumentsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Item URL] nVarchar(2500), [Created By] Varchar(255), [Created Date] DateTime, [Size (in MB)] Float, [Checked Out By] Varchar(255), [Checked Out Date] DateTime, [Check Out Status] Varchar(255)")
            ' ListVersionHistoryTable is keyed by [Document URL] alone and has no [Web URL] or
            ' [Web Title] column, so grouping its rows by site needs the URL itself. Versions are
            ' Float values, such as 2.0 for a major version.
            theListSchemasHtbl.Add("ListVersionHistoryTable", "[Document URL] nVarchar(2500), [Latest Version] Float, [Number of Versions] Int, [Version ID] Float, [Created By] Varchar(255), [Created Date] DateTime, [Modified By] Varchar(255), [Modified Date] DateTime, [Size (in MB)] Float")
            theListSchemasHtbl.Add("ListWorkflowTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Workflow Template] Varchar(255), [Workflow Name] Varchar(255), [Description] nVarchar(2500), [Created Date] DateTime, [Modified Date] DateTime, [Task List] Varchar(255), [History List] Varchar(255), [Allow Manual Start] Varchar(5), [Auto Start Workflow On Item Creation] Varchar(5), [Auto Start Workflow On Item Change] Varchar(5), [Permissions] nVarchar(2500)")
            theListSchemasHtbl.Add("ListWorkflowStatusTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Base Template] Varchar(255), [List Name] Varchar(255), [Item URL] Varchar(255), [Item Name] Varchar(455), [Workflow Name] Varchar(255), [Initiator] Varchar(255), [Started On] DateTime,[Last Run] DateTime, [Task Title] nVarchar(2500),[Task Assigned To] Varchar(255),[Due Date] DateTime, [Task Status] Varchar(255), [Outcome] nVarchar(2500)")
            theListSchemasHtbl.Add("ListHitsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [List URL] nVarchar(2500) , [List Name] Varchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Last Accessed Date] DateTime, [Last Accessed Date Hits] Int")
            ' [Front-end Web Server] comes first here, ahead of [Web URL]. [Visited Date] and
            ' [Visited Time] are sql_variant, so each value keeps the type it was inserted with.
            theListSchemasHtbl.Add("ListVisitsTable", "[Front-end Web Server] Varchar(700), [Web URL] nVarchar(2500), [Web Title] Varchar(255), [List Name] Varchar(255),[Item URL] nVarchar(2500),[Total Visit Count] Int,[Item Name] Varchar(255),[Item ID] Int,[Visit Count] Int,[Action] Varchar(100),[Item Visit URL] nVarchar(2500), [Visited By] Varchar(255), [Visited Date] sql_variant,[Visited Time] sql_variant")
            ' The ListAudit entries for visited, updated, created, checked-in, checked-out,
            ' deleted and restored items share one column list. Only the key name tells which
            ' event a row records.
            theListSchemasHtbl.Add("ListAuditVisitedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditUpdatedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditCreatedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditCheckedInItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditCheckedOutItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditDeletedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditRestoredItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Item URL] nVarchar(2500), [Occurred] DateTime, [Performed By] Varchar(255)")
            ' The copied and renamed item audits replace [Item URL] with a pair of before and
            ' after values: source and destination URLs, or old and new names.
            theListSchemasHtbl.Add("ListAuditCopiedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Source URL] Varchar(255), [Destination URL] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditRenamedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Old Name] Varchar(255), [New Name] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            theListSchemasHtbl.Add("ListAuditContentTypesAddedTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255),[List Name] Varchar(255), [Content Type Name] Varchar(255), [Group Name] Varchar(255), [Occurred] DateTime, [Performed By] Varchar(255)")
            ' The site-level item tables record both the user name and the display name of the
            ' acting user. The deleted-items variant also records who created and who last
            ' modified the item.
            theListSchemasHtbl.Add("SiteLevelNewlyAddedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Item URL] nVarchar(2500), [Item Name] Varchar(800), [Created By - User Name] Varchar(255), [Created By - Display Name] Varchar(255), [Created Date] DateTime, [Size (in MB)] Float")
            theListSchemasHtbl.Add("SiteLevelModifiedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Item URL] nVarchar(2500), [Item Name] Varchar(800), [Modified By - User Name] Varchar(255), [Modified By - Display Name] Varchar(255), [Modified Date] DateTime, [Size (in MB)] Float")
            theListSchemasHtbl.Add("SiteLevelDeletedItemsTable", "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Item URL] nVarchar(2500), [Item Name] Varchar(800), [Deleted By - User Name] Varchar(255), [Deleted By - Display Name] Varchar(255), [Deleted Date] DateTime,[Created By - User Name] varchar(255),[Created date] DateTime,[Last Modified By - User Name] varchar(255),[Last Modified Date] DateTime,[Size (in MB)] Float")
            ' This definition begins with a space before [Web URL], the same as the ListOfURL
            ' entries. It sits inside the column list and does not affect the SQL column names.
            theListSchemasHtbl.Add("ListActivityTable", " [Web URL] nVarchar(2500), [Web Title] Varchar(1250), [List URL] nVarchar(2500), [List Name] Varchar(1250), [First Activity Date] DateTime, [First Activity - User Name] Varchar(1250), [First Activity - Item Name] Varchar(1250),[First Activity - Item URL] Varchar(1250),[First Activity - Transaction] Varchar(1250), [Last Activity Date] DateTime, [Last Activity - User Name] Varchar(1250), [Last Activity - Item Name] Varchar(1250),[Last Activity - Item URL] Varchar(1250),[Last Activity - Transaction] Varchar(1250)")

        Catch ex As Exception

            ' Unlike the site builder, this Catch binds the exception and logs ex.Message, which
            ' holds the same text that Err.Description would carry.
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListTablesAndQueries()", ex.Message)

        End Try

        ' Returns the table whether or not an Add failed, so a caller cannot tell a complete
        ' result from a partial one except by checking for the keys it needs.
        Return theListSchemasHtbl

    End Function
#End If
#End Region
End Class
