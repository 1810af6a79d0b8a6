' Supplies the column layouts for report tables. GetFieldsFor2007 turns a report category and
' report name into one pipe-delimited string of column headers. GetDefaultFields gives a
' bracket-wrapped column name for a whole category. The two table helpers add fixed column sets to
' a DataTable the caller passes in. No state is shared, so the methods can be called in any order,
' as long as each table helper runs once on a table that lacks its columns. Unknown categories or
' report names give an empty string rather than an error.
Partial Public Class DataTableOperations

    ''' <summary>
    ''' Finds the column list with two nested Select Case blocks. The outer block picks the category
    ''' and accepts both the spaced title form and the upper-case form; the inner block picks the
    ''' report. Each match returns at once, so the first matching Case wins. Splitting the result on
    ''' '|' gives the headers in display order; for example, 'Self Service Site Management' splits
    ''' into 3 names. isPRTask changes only the 'List Visits' layout.
    ''' </summary>
    Public Shared Function GetFieldsFor2007(ByVal reportCategory As String, ByVal reportName As String, Optional ByVal isPRTask As Boolean = True, Optional ByVal url As String = "", Optional ByVal view As String = "", Optional ByVal metadataFormat As String = "") As String

        ' Matching follows the project's Option Compare setting. Under the default binary compare,
        ' 'web application' or 'Site ' with a trailing space matches no Case and ends at the empty
        ' return at the bottom.
        Select Case reportCategory

            ' Most layouts in this category start with the 'Web Application' column, the name
            ' GetDefaultFields returns for this category. 'Farm Features' and 'Page Visits' start
            ' with other columns.
            Case "Web Application", "WEBAPPLICATION"

                ' There is no Case Else, so an unknown report name leaves this Select without
                ' returning and falls through to the final empty-string return.
                Select Case reportName

                    Case "Authentication Providers" : Return "Web Application|Zone|Allow Anonymous|Authentication Mode|Allow Client Object Model Requires Use RemoteAPIs Permission|Enable Client Integration|Disable Kerberos|Allow Use Basic Authentication"

                    Case "Farm Features" : Return "Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Version"

                    Case "Web Application Summary" : Return "Web Application|Version|Host Name|Port Number|Zone|Allow Anonymous|Authentication Mode|Authentication Provider|Use Secure Sockets Layer|Application Pool Name|Application Pool Status|Identity Type|User Name|Number of Content Databases|Content Databases"

                    Case "Site Collection Summary" : Return "Web Application|Site Collection URL|Created Date|Last Item Modified Date|Last Content Modified Date|Last Security Modified Date|Primary Owner Name|Primary Owner Display Name|Primary Owner E-Mail|Secondary Owner Name|Secondary Owner Display Name|Secondary Owner E-Mail|Number of sub-webs|Number of Users|Number of Groups|Number of Alerts|Content Database Name"

                    Case "Site Collection Quotas and Locks" : Return "Web Application|Site URL|Owner Login Name|Quota Template|Storage Maximum Level (in MB)|Current Storage Used (in MB)|Storage Warning Level (in MB)|Read Locked|Write Locked"

                    Case "Web Application Use Confirmation and Deletion" : Return "Web Application|Send Unused Site Collection E-Mail Notification|Send Notifications After (in days)|Unconfirmed Site Collection Deletion Enabled|Number of Notifications Before Deletion"

                    Case "Self Service Site Management" : Return "Web Application|Self Service Site Creation Enabled|Require Secondary Contact"

                    Case "Web Application General Settings" : Return "Web Application|Default Time Zone|Default Quota Template|Presence Enabled|Maximum Upload Size (in MB)|Alerts Enabled|Alerts Limited|Maximum Alerts|RSS Feeds Enabled|Blog API Enabled|Blog API Authentication Enabled|Security Validation Enabled|Security Validation Expires|Security Validation Timeout (in mins)|Send Login Credentials By E-Mail|Event Handlers Enabled|Delete Log Entries|Log Retention Period (in days)|Recycle Bin Enabled|Recycle Bin Cleanup Enabled|Recycle Bin Retention Period (in days)|Second Stage Recycle Bin Quota (in percentage)"

                    Case "Web Application E-Mail Settings" : Return "Web Application|From Address|Reply To Address|Outbound SMTP Server"

                    Case "Content Databases" : Return "Web Application|Database Name|Database Status|Database Server|Current Number of Sites|Site Level Warning|Maximum Number of Sites|Disk Size Required For Backup (in MB)"

                    Case "Data Retrieval Settings" : Return "Web Application|Inherit Central Administration Application Settings|Data Retrieval Services|Limit Response Size (in KB)|Data Source Time-out (in secs)|Services Enabled|Update Support Enabled"

                    Case "Web Part Pages Security" : Return "Web Application|Allow Web Parts To Communicate|Allow Access To Web Part Catalog"

                    Case "Web Application User Permissions" : Return "Web Application|User Permissions"

                    ' This layout starts with the server column, so 'Web Application' is only its
                    ' second field.
                    Case "Page Visits" : Return "Front-end Web Server|Web Application|Site URL|Page URL|User|Client IP Address|Visited Date"

                    Case "Site Collection Workflow Templates" : Return "Web Application|Site URL|Workflow Template Name|Description|Associations|In Progress"

                    Case "Site Collection Administrators" : Return "Web Application|Site Collection URL|Created Date|Admin Type|Admin Name|Admin Login Name|Admin E-Mail"

                    Case "Web Application Features" : Return "Web Application|Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden"

                    Case "Site Collection Features" : Return "Web Application|Site URL|Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden"

                    Case "Blocked File Types" : Return "Web Application|Blocked File Types"

                    Case "Alternate Access Mappings" : Return "Web Application|Internal URL|URL Zone|Public URL for Zone"

                    ' Uses the same four columns as the plain 'Alternate Access Mappings' report,
                    ' so both reports produce tables of identical shape.
                    Case "Alternate Access Mappings - External Resource" : Return "Web Application|Internal URL|URL Zone|Public URL for Zone"

                    Case "Managed Paths" : Return "Web Application|Number of Managed Paths|Managed Path Name|Managed Path Type"

                End Select

            ' Most Site layouts start with 'Web URL|Web Title', which matches the '[Web URL]'
            ' default. 'Audit Permission Changes' and the two inventory reports at the end start
            ' with other columns.
            Case "Site", "SITE"

                Select Case reportName

                    Case "Site Summary" : Return "Web URL|Web Title|Author|Created Date|Last Item Modified Date|Web Size (in MB)|Cumulative Size (in MB)|Number of sub-webs|Number of Users|Number of Groups|Number of Lists|Number of Alerts|Number of Content Types|Number of Site Columns"

                    Case "Site Settings" : Return "Web URL|Web Title|Description|Time Zone|Theme|Template|Quick Launch Enabled|Tree View Enabled|RSS Enabled|Master Page Reference Enabled|Master Page URL"

                    Case "Site Security" : Return "Web URL|Web Title|Allow Anonymous Access|Anonymous State|Allow Unsafe Updates|Authentication Mode|Has External Security Provider|Inherits Role Assignments|Inherits Role Definitions|Request Access Enabled|Request Access E-Mail"

                    Case "Page Hits" : Return "Web URL|Web Title|File URL|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"

                    ' The monthly layouts name only Month1, Month2 and Month31, with three literal
                    ' '.' entries between them. A split here yields 11 items: five leading
                    ' columns, Month1, Month2, three '.' and Month31.
                    Case "Page Hits - Monthly Usage" : Return "Web URL|Web Title|Page URL|Last Accessed Date|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"

                    Case "Site Visitors - Monthly Usage" : Return "Web URL|Web Title|User|Last Accessed Date|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"

                    ' The same pattern with three leading columns gives 9 items when split: Web
                    ' URL, Web Title, Total Hits, Month1, Month2, three '.' entries and Month31.
                    Case "Site Hits Summary - Monthly Usage" : Return "Web URL|Web Title|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"

                    Case "Site Visitors" : Return "Web URL|Web Title|User|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"

                    Case "Site Hits Summary" : Return "Web URL|Web Title|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"

                    Case "Site Content Types" : Return "Web URL|Web Title|Content Type|Description|Group|Document Template|Document Template URL|Read Only|Version|Column References"

                    Case "Site Permission Levels" : Return "Web URL|Web Title|Permission Level|Description|Permissions"

                    Case "Site Permissions" : Return "Web URL|Web Title|Unique|Unique Ancestor|Groups/Users|Account Type|Description|Group Owner|Permission Levels|Members"

                    Case "Invited Users - Feature Status" : Return "Web URL|Web Title|Enterprise Site Collection Features|Enterprise Site Features|Account Display Name|Account Name|Account Type|Permission Levels"

                    Case "Site Features" : Return "Web URL|Web Title|Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Version"

                    Case "Site Templates" : Return "Web URL|Web Title|Category|Template Title|Description|Template Name|ID"

                    Case "Content Alerts" : Return "Web URL|Web Title|List URL|List Name|Item Name|Alert Title|Owner|Set for|Alert Type|Alert Filter|Alert Frequency|Alert Status|Email Recipient|Alert Day|Alert Time"

                    Case "List Templates" : Return "Web URL|Web Title|List Template|Internal Name|Description|Document Template|Type|Base Type|Category Type|On Quick Launch|Is Custom Template"

                    Case "Web Parts" : Return "Web URL|Web Title|Web Part Title|Web Part Name|Parent Folder|Author|Created Date|Last Modified By|Last Modified Date|Size (in KB)"

                    Case "Web Pages" : Return "Web URL|Web Title|Web Page Title|Web Page Url|Author|Web Part Title|Created On|Last Modified|Page Size (in KB)|Total Size (in KB)"

                    Case "Recycle Bin Summary" : Return "Web URL|Web Title|Number of Items|Last Item Deleted Date|Last Item Deleted By|Total Size (in MB)"

                    Case "Web Parts Utilization" : Return "Web URL|Web Title|Web Part Title|Web Part Name|Web Page Title|Web Page Url|Size (in KB)"

                    Case "Site Group Settings" : Return "Web URL|Web Title|Group Name|Inherits Permission|View Membership|Edit Membership|Join/Leave Group|Auto Accept|Permission Levels"

                    Case "Site Columns" : Return "Web URL|Web Title|Column Name|Type Internal Name|Type Display Name|Group|Description|Required|Default Value|Push Changes To Lists|ReadOnly Field|Used In Web Content Types|Version"

                    Case "Audit Page Visits" : Return "Web URL|Web Title|Page URL|Occurred|Performed By"

                    Case "Audit Deleted Sites" : Return "Web URL|Web Title|Deleted Site|Occurred|Performed By"

                    Case "Audit Deleted Lists" : Return "Web URL|Web Title|Deleted List|Occurred|Performed By"

                    Case "Audit Search" : Return "Web URL|Web Title|Query|Search Scope|Occurred|Performed By"

                    Case "Audit Group Created" : Return "Web URL|Web Title|Group Name|Occurred|Performed By"

                    Case "Audit Group Deleted" : Return "Web URL|Web Title|Group ID|Occurred|Performed By"

                    Case "Audit Group Member Changes" : Return "Web URL|Web Title|Action Performed|User Name|Group Name|Occurred|Performed By"

                    Case "Audit Permissions Changed" : Return "Web URL|Web Title|URL|Groups/Users|Occurred|Performed By"

                    Case "Audit Permission Level Changes" : Return "Web URL|Web Title|Event|Audit Location|Permission Level ID|Permission Level|Old Base Permissions|New Base Permissions|Occurred|Performed By"

                    Case "Site User Logon" : Return "Web URL|Web Title|Front-end Web Server|Client IP|User Name|Logon Date|Logon Time"

                    Case "Site Activity" : Return "Web URL|Web Title|First Activity Date|First Activity - User Name|First Activity - Transaction|Last Activity Date|Last Activity - User Name|Last Activity - Transaction"

                    Case "Regional Settings" : Return "Web URL|Web Title|Locale|Time Zone|Calendar|Alternate Calendar|Work Days|First Day of Week|First Week of Year|Start Time|End Time|Time Format"

                    Case "Audit Settings Changes" : Return "Web URL|Web Title|Occurred|Old Settings|New Settings|Performed By|Performed By ID"

                    ' Unlike the other Site audit layouts, this one has no Web URL or Web Title
                    ' column and starts with the event time.
                    Case "Audit Permission Changes" : Return "Occurred|Audit URL|Event|Group/Users ID|Groups/Users|Old Permission|New Permission|Changes in Permission|Performed By"

                    Case "Site Usage Summary" : Return "Web URL|Web Title|Created Date|Modified Date|Number of sub-webs|Number of lists|Number of list items|Storage (MB)|Total Page Views|Total Hits|Number of visited users|User|User Hits"

                    ' Both inventory layouts start with title and URL columns instead of Web URL.
                    ' They end with either group columns or a Permission Type, Permission Level
                    ' and Groups/Users triple.
                    Case "Site Collection Inventory" : Return "Site Title|Site URL|Created Date|Modified Date|UI version|Description|Cumulative size (MB)|Number of sub-webs|Number of site groups|Number of lists|Number of Content types|Group Name|Group Members"

                    Case "Site Inventory" : Return "Site Title|Site URL|Created Date|Modified Date|Description|Number of columns|Number of sub-webs|Number of lists|Number of groups|Number of Content types|Permission Type|Permission Level|Groups/Users"

                End Select

            ' List reports share the '[Web URL]' default. 'Version History', 'List Visits' and the
            ' two inventory layouts start with other columns.
            Case "List", "LIST"

                Select Case reportName

                    Case "List Summary" : Return "Web URL|Web Title|List Name|Base Template|Number of Columns|Number of Users|Number of Folders|Number of Items|List Size (in MB)|Author|Created Date|Last Modified Date|Last Item Deleted Date"

                    Case "List General Settings" : Return "Web URL|Web Title|Base Template|List Name|Description|Attachments Enabled|On Quick Launch Bar|Permission Inheritance|Versioning Enabled|Minor Versions Enabled|Folder Creation Enabled|RSS Enabled|EMail Enabled|Major Version Limit|Major With Minor Version Limit|Unique Role Assignments|Force Check Out|Allow Content Types|Allow Everyone To View Items"

                    Case "List Views" : Return "Web URL|Web Title|Base Template|List Name|View Name|View Type|Default View|Display Items in Batches|Number of Items to Display"

                    Case "List Columns" : Return "Web URL|Web Title|Base Template|List Name|Column Name|Type|Description|Required|Default Value|ReadOnly Field|Version"

                    Case "File Types" : Return "Web URL|Web Title|Base Template|List Name|File Type|Count|Total Size (in MB)"

                    Case "List Permissions" : Return "Web URL|Web Title|Base Template|List Name|Account Type|Groups/Users|Display Name|Full Name|Designation|Company Name|Description|Group Owner|Permission Levels|Group Members"

                    Case "List Item Summary" : Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Created By|Created Date|Modified By|Modified Date|Has Published Version|Content Type|Number of Attachments|Attachments|Size (in MB)"

                    Case "List Item Security" : Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Groups/Users|Permission Levels"

                    ' Two report names share one Case, so the 'Library only' variant returns
                    ' exactly the same nine columns.
                    Case "Checked Out Documents", "Checked Out Documents (Library only)" : Return "Web URL|Web Title|Item URL|Created By|Created Date|Size (in MB)|Checked Out By|Checked Out Date|Check Out Status"

                    Case "Version History" : Return "Item URL|Latest Version|Number of Versions|Version ID|Created By|Created Date|Modified By|Modified Date|Size (in MB)"

                    Case "List Hits" : Return "Web URL|Web Title|List URL|List Name|Total Hits|Last 31 day hits|Last Accessed Day|Last Accessed Day Hits"

                    Case "List Hits - Monthly Usage" : Return "Web URL|Web Title|List Name|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"

                    ' This is the only layout that depends on isPRTask.
                    Case "List Visits"
                        ' With the default True the layout has 14 columns. With False, Web URL,
                        ' Web Title and List Name are dropped, leaving 11 columns that start
                        ' 'Front-end Web Server|Item URL'.
                        If isPRTask = True Then
                            Return "Front-end Web Server|Web URL|Web Title|List Name|Item URL|Item ID|Total Visit Count|Item Name|Item Visit URL|Visit Count|Action|Visited By|Visited Date|Visited Time"
                        Else
                            Return "Front-end Web Server|Item URL|Item ID|Total Visit Count|Item Name|Item Visit URL|Visit Count|Action|Visited By|Visited Date|Visited Time"
                        End If

                    Case "List Workflow Settings" : Return "Web URL|Web Title|Base Template|List Name|Workflow Template|Workflow Name|Description|Created Date|Modified Date|Task List|History List|Allow Manual Start|Auto Start Workflow On Item Creation|Auto Start Workflow On Item Change|Permissions"

                    Case "List Workflow Status" : Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Workflow Status|Workflow Name|Initiator|Started On|Last Run|Task Title|Task Assigned To|Due Date|Task Status|Outcome"

                    Case "List Folders Security" : Return "Web URL|Web Title|Base Template|List Name|Folder Name|Folder URL|Groups/Users|Permission Levels"

                    Case "Audit Visited Items" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By|Display Name|Full Name|Designation|Company Name"

                    Case "Audit Updated Items" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"

                    Case "Audit Copied Items" : Return "Web URL|Web Title|List Name|Source URL|Destination URL|Item Type|Item Name|Occurred|Performed By"

                    Case "Audit Renamed Items" : Return "Web URL|Web Title|List Name|Old Name|New Name|Occurred|Performed By"

                    Case "Audit Checked-In Items" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"

                    Case "Audit Checked-Out Items" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"

                    ' Unlike the neighbouring item audits, this layout has no Item Name column, so
                    ' it splits into 7 fields instead of 8.
                    Case "Audit Deleted Items" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Occurred|Performed By"

                    Case "Audit Restored Items" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"

                    Case "Audit Profile Changed" : Return "Web URL|Web Title|List Name|Content Type Name|Group Name|Occurred|Performed By"

                    Case "Newly Added Items" : Return "Web URL|Web Title|Item URL|Item Name|Created By - User Name|Created By - Display Name|Created Date|Size (in MB)"

                    Case "Last Modified Items" : Return "Web URL|Web Title|Item URL|Item Name|Modified By - User Name|Modified By - Display Name|Modified Date|Size (in MB)"

                    Case "Last Deleted Items" : Return "Web URL|Web Title|Item URL|Item Name|Deleted By - User Name|Deleted By - Display Name|Deleted Date|Created By - User Name|Created Date|Last Modified By - User Name|Last Modified Date|Size (in MB)"

                    Case "List Activity" : Return "Web URL|Web Title|List URL|List Name|First Activity - Item Name|First Activity - Item URL|First Activity Date|First Activity - User Name|First Activity - Transaction|Last Activity - Item URL|Last Activity - Item Name|Last Activity Date|Last Activity - User Name|Last Activity - Transaction"

                    Case "List Transaction" : Return "Web URL|Web Title|Item URL|Item Name|Transaction|Transaction Date|Performed By - User Name|Performed By - Display Name|Size (in MB)"

                    Case "Audit Item Actions" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Action|Occurred|Performed By"

                    ' Among the List layouts, only this one carries Event Name, Event Data and a
                    ' Performed By ID column.
                    Case "Audit Custom Events" : Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Event Name|Event Data|Occurred|Performed By|Performed By ID"

                    ' The List inventory layouts mirror the Site inventory ones. They start with
                    ' their own title and URL columns and end with the Permission Type, Permission
                    ' Level and Groups/Users triple.
                    Case "List Inventory" : Return "List Title|List URL|Description|Created Date|Modified Date|List Template|Base Type|Number of List Items|File Type|Number of Columns|Permission Type|Permission Level|Groups/Users"

                    Case "List Item Inventory" : Return "List Name|List Item URL|List Item ID|List Item Title|Author|Created Date|Editor|Modified Date|File Directory|File Type|Version|File Size (in MB)|Permission Type|Permission Level|Groups/Users"

                End Select

        End Select

        ' Reached when the category matches no Case, or when an inner Select finds no matching
        ' report name.
        Return ""

    End Function

    ''' <summary>
    ''' Returns the bracket-wrapped default column for a category. Only reportKey is read, so every
    ''' report in a category gets the same answer; for example, ('List', 'Version History') still
    ''' yields '[Web URL]'.
    ''' </summary>
    Public Shared Function GetDefaultFields(ByVal reportKey As String, ByVal reportName As String) As String

        Select Case reportKey

            ' Accepts the same two spellings per category as GetFieldsFor2007, so a key that works
            ' there works here too.
            Case "Web Application", "WEBAPPLICATION"
                Return "[Web Application]"
            Case "Site", "SITE"
                Return "[Web URL]"
            ' List returns the same name as Site, and most List layouts above also begin with Web
            ' URL.
            Case "List", "LIST"
                Return "[Web URL]"

        End Select

        ' Any other key, including a different letter case under binary compare, gets an empty
        ' string.
        Return ""

    End Function

    ''' <summary>
    ''' Adds the five text columns of the custom report table to the caller's DataTable. The columns
    ''' change through the reference either way, and the method never replaces the table. Calling it
    ''' twice on one table fails, because Columns.Add throws a DuplicateNameException for a name
    ''' already present.
    ''' </summary>
    Public Shared Function GetCustomReportFields(ByRef dCustomReportsTable As DataTable) As Boolean

        ' Type.GetType("System.String") resolves to the String type, so every column here holds
        ' text.
        dCustomReportsTable.Columns.Add("Custom Report Name", Type.GetType("System.String"))
        dCustomReportsTable.Columns.Add("Description", Type.GetType("System.String"))
        dCustomReportsTable.Columns.Add("Report Name", Type.GetType("System.String"))
        dCustomReportsTable.Columns.Add("Selected Fields", Type.GetType("System.String"))
        dCustomReportsTable.Columns.Add("Criteria", Type.GetType("System.String"))

        ' Puts a unique constraint on the report name. Adding a row whose name already exists
        ' throws a ConstraintException, so the name can serve as the row's key.
        dCustomReportsTable.Columns("Custom Report Name").Unique = True

        ' The 0 converts to False for the Boolean result, so the return value never signals
        ' success; the added columns are the real output.
        Return 0

    End Function

    ''' <summary>
    ''' Adds the task properties columns. Task Name has no unique constraint, so several rows may
    ''' share a name.
    ''' </summary>
    Public Shared Function GetTaskPropertiesFields(ByRef dPropertiesTable As DataTable) As Boolean

        dPropertiesTable.Columns.Add("Task Name", Type.GetType("System.String"))
        ' The two date columns are typed DateTime. A value assigned there that cannot convert to a
        ' date is rejected, unlike the free-text columns.
        dPropertiesTable.Columns.Add("Created Date", Type.GetType("System.DateTime"))
        dPropertiesTable.Columns.Add("Last Modified Date", Type.GetType("System.DateTime"))
        dPropertiesTable.Columns.Add("Source", Type.GetType("System.String"))
        dPropertiesTable.Columns.Add("Owner User", Type.GetType("System.String"))

        ' As in GetCustomReportFields, the 0 becomes False, so callers can't tell success from the
        ' return value.
        Return 0

    End Function

End Class
