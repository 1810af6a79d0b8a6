''' <summary>
''' Maps a report, identified by a parent category and a report name, to the column header row for
''' that report as one pipe-delimited string. A single shared function does a two-level lookup: the
''' outer Select Case picks the category (web application, site, list or security) and the inner
''' Select Case picks the report within it. Each header lists column titles in the order the
''' report's columns appear. Unknown categories and unknown report names produce an empty string, so
''' callers can test for "" rather than catch an exception. Apart from one report whose header
''' depends on a flag, the returned strings are fixed literals.
''' </summary>
Public Class ReportHeaderProvider
    ''' <summary>
    ''' Returns the header string for the given category and report name. The category is matched
    ''' first and the report name only within that category, so the same report name can give
    ''' different headers, or none, depending on the parent. Of the optional parameters, only
    ''' blnParentListFirst is read, and only by the "List Visits" report; its default of True gives
    ''' the longer header.
    ''' </summary>
    Public Shared Function GetColumnHeaders(ByVal strParentReportName As String, ByVal strReportName As String, Optional ByVal blnParentListFirst As Boolean = True, Optional ByVal wholeWebEnable As String = "", Optional ByVal securitypCompName As String = "", Optional ByVal secondCompName As String = "") As String
        ' The outer match is on the category name. For example, "List Permissions" has entries
        ' under both "List" and "Security" but not under "Site", so passing "Site" with that
        ' report name reaches the inner Case Else and returns "".
        Select Case strParentReportName
            ' A title-case spelling and an all-caps spelling are both listed so either form
            ' selects this branch. Most headers here begin with a "Web Application" column, so
            ' each row can be tied to its web application.
            Case "Web Application", "WEBAPPLICATION"
                ' Report names are matched as the exact literals below. A name with different
                ' spacing or punctuation matches no case and falls to Case Else.
                Select Case strReportName
                    Case "Web Application Summary"
                        ' Fifteen columns. "Number of Content Databases" comes before the "Content
                        ' Databases" column, so a row's count and list of databases sit next to
                        ' each other.
                        Return "Web Application|Version|Host Name|Port Number|Zone|Allow Anonymous|Authentication Mode|Authentication Provider|Use Secure Sockets Layer|Application Pool Name|Application Pool Status|Identity Type|User Name|Number of Content Databases|Content Databases"
                    Case "Site Collection Summary"
                        ' Nineteen columns. Primary and secondary owners each get the same
                        ' three-column group (name, display name, e-mail), so position 7 starts
                        ' the primary group and position 10 starts the secondary group.
                        Return "Web Application|Site Collection URL|Created Date|Last Item Modified Date|Last Content Modified Date|Last Security Modified Date|Primary Owner Name|Primary Owner Display Name|Primary Owner E-Mail|Secondary Owner Name|Secondary Owner Display Name|Secondary Owner E-Mail|Number of sub-webs|Number of Users|Number of Groups|Number of Alerts|Automatically Trim the Audit Log|Audit Log Trimming Retention Period|Content Database Name"
                    Case "Site Collection Quotas and Locks"
                        Return "Web Application|Site URL|Owner Login Name|Quota Template|Storage Maximum Level (in MB)|Current Storage Used (in MB)|Storage Warning Level (in MB)|Read Locked|Write Locked"
                    Case "Web Application Use Confirmation and Deletion"
                        Return "Web Application|Send Unused Site Collection E-Mail Notification|Send Notifications After (in days)|Unconfirmed Site Collection Deletion Enabled|Number of Notifications Before Deletion"
                    Case "Self Service Site Management"
                        Return "Web Application|Self Service Site Creation Enabled|Require Secondary Contact"
                    Case "Web Application General Settings"
                        ' Twenty-two columns. This is the widest header in this category, and
                        ' every column after "Web Application" is a setting value for that
                        ' application.
                        Return "Web Application|Default Time Zone|Default Quota Template|Presence Enabled|Maximum Upload Size (in MB)|Alerts Enabled|Alerts Limited|Maximum Alerts|RSS Feeds Enabled|Blog API Enabled|Blog API Authentication Enabled|Security Validation Enabled|Security Validation Expires|Security Validation Timeout (in mins)|Send Login Credentials By E-Mail|Event Handlers Enabled|Delete Log Entries|Log Retention Period (in days)|Recycle Bin Enabled|Recycle Bin Cleanup Enabled|Recycle Bin Retention Period (in days)|Second Stage Recycle Bin Quota (in percentage)"
                    Case "Web Application E-Mail Settings"
                        Return "Web Application|From Address|Reply To Address|Outbound SMTP Server"
                    Case "Content Databases"
                        Return "Web Application|Database Name|Database Status|Database Server|Exists In Farm|Attached To Farm|Current Number of Sites|Site Level Warning|Maximum Number of Sites|Disk Size Required For Backup (in MB)"
                    Case "Data Retrieval Settings"
                        Return "Web Application|Inherit Central Administration Application Settings|Data Retrieval Services|Limit Response Size (in KB)|Data Source Time-out (in secs)|Services Enabled|Update Support Enabled"
                    Case "Web Part Pages Security"
                        Return "Web Application|Allow Web Parts To Communicate|Allow Access To Web Part Catalog|Allow Contributors To Edit Scriptable Web Parts"
                    Case "Web Application User Permissions"
                        Return "Web Application|User Permissions"
                    ' Unlike the other reports in this category, this header begins with
                    ' "Front-end Web Server", so "Web Application" is the second column, not the
                    ' first.
                    Case "Page Visits"
                        Return "Front-end Web Server|Web Application|Site URL|Page URL|User|Client IP Address|Visited Date"
                    Case "Site Collection Workflow Templates"
                        Return "Web Application|Site URL|Workflow Template Name|Description|Associations|In Progress"
                    Case "Site Collection Administrators"
                        Return "Web Application|Site Collection URL|Created Date|Admin Type|Admin Name|Admin Login Name|Admin E-Mail"
                    ' The web application, site collection and farm feature headers share the same
                    ' feature columns. The site collection version inserts "Site URL" after "Web
                    ' Application", which gives nine columns instead of eight.
                    Case "Web Application Features"
                        Return "Web Application|Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Scope|Version"
                    Case "Site Collection Features"
                        Return "Web Application|Site URL|Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Scope|Version"
                    Case "Blocked File Types"
                        Return "Web Application|Blocked File Types"
                    Case "Resource Throttling Settings"
                        Return "Web Application|List View Threshold|Object Model Override|List View Threshold for Auditors and Administrators|List View Lookup Threshold|Daily Time Window for Large Queries|Daily Unthrottled Operations Hour|Daily Unthrottled Operations Minute|Daily Unthrottled Operations Duration|Maximum Unique Permissions Per List|Change Log Retention Period"
                    Case "SharePoint Designer Settings - Web Application Level"
                        Return "Web Application|Allow SharePoint Designer to be used in this Web Application|Allow Site Collection Administrators to Detach Pages from the Site Template|Allow Site Collection Administrators to Customize Master Pages and Layout Pages|Allow Site Collection Administrators to see the URL Structure of their Web Site"
                    Case "SharePoint Designer Settings - Site Collection Level"
                        Return "Web Application|Site Collection URL|Allow Site Owners and Designers to use SharePoint Designer in this Site Collection|Allow Site Owners and Designers to Detach Pages from the Site Definition|Allow Site Owners and Designers to Customize Master Pages and Layout Pages|Allow Site Owners and Designers to See the Hidden URL structure of their Web Site"
                    ' This report and the external-resource variant below return identical
                    ' four-column headers. Their rows can be laid out the same way, but a change
                    ' to one header will not reach the other.
                    Case "Alternate Access Mappings"
                        Return "Web Application|Internal URL|URL Zone|Public URL for Zone"
                    Case "Alternate Access Mappings - External Resource"
                        Return "Web Application|Internal URL|URL Zone|Public URL for Zone"
                    Case "Authentication Providers"
                        Return "Web Application|Zone|Allow Anonymous|Authentication Mode|Allow Client Object Model Requires Use RemoteAPIs Permission|Enable Client Integration|Disable Kerberos|Allow Use Basic Authentication"
                    ' Although it sits in the web application category, this header has no "Web
                    ' Application" column and no "Scope" column. It has six columns, starting with
                    ' "Feature Name".
                    Case "Farm Features"
                        Return "Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Version"
                    ' Seven columns. The two usage columns carry their time span in the title
                    ' itself, "(Last 14 days)" and "(Today)", so the title text, not a separate
                    ' column, tells the reader the period.
                    Case "Sandboxed Solutions"
                        Return "Web Application|Site Collection URL|Solution Name|Solution Id|Solution Status|Total Average Resource Usage(Last 14 days)|Total Current Resource Usage(Today)"
                    Case "Managed Metadata Collection"
                    ' Four columns. "Number of Managed Paths" sits beside the per-path name and
                    ' type columns.
                    Case "Managed Paths"
                        Return "Web Application|Number of Managed Paths|Managed Path Name|Managed Path Type"
                    ' Any report name not listed for this category returns an empty string instead
                    ' of raising an error.
                    Case Else
                        Return ""
                End Select
            ' Site-level headers almost all begin with "Web URL|Web Title", so the first two
            ' columns identify the web each row belongs to.
            Case "Site", "SITE"
                Select Case strReportName
                    ' Thirteen columns. "Web Size" is given in MB, as the header text states.
                    Case "Site Summary"
                        Return "Web URL|Web Title|Author|Created Date|Last Item Modified Date|Web Size (in MB)|Number of sub-webs|Number of Users|Number of Groups|Number of Lists|Number of Alerts|Number of Content Types|Number of Site Columns"
                    Case "Site Settings"
                        Return "Web URL|Web Title|Description|Time Zone|Theme|Template|Quick Launch Enabled|Tree View Enabled|RSS Enabled|Master Page Reference Enabled|Master Page URL"
                    Case "Site Security"
                        Return "Web URL|Web Title|Allow Anonymous Access|Anonymous State|Allow Unsafe Updates|Authentication Mode|Has External Security Provider|Inherits Role Assignments|Inherits Role Definitions|Request Access Enabled|Request Access E-Mail"
                    Case "Page Hits"
                        Return "Web URL|Web Title|File URL|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"
                    ' The monthly-usage headers write the month range as "Month1 (Current
                    ' Month)|Month2|.|.|.|Month31". Splitting this string on "|" gives eleven
                    ' entries, three of which are a literal ".", not 31 month titles.
                    Case "Page Hits - Monthly Usage"
                        Return "Web URL|Web Title|Page URL|Last Accessed Date|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    Case "Site Visitors"
                        Return "Web URL|Web Title|User|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"
                    Case "Site Visitors - Monthly Usage"
                        Return "Web URL|Web Title|User|Last Accessed Date|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    ' This summary has a single "Recent Month Hits" column, while the monthly
                    ' variant below replaces it with the Month1 to Month31 run. Splitting the
                    ' monthly variant on "|" gives nine entries.
                    Case "Site Hits Summary"
                        Return "Web URL|Web Title|Total Hits|Recent Month Hits|Recent Day|Recent Day Hits"
                    Case "Site Hits Summary - Monthly Usage"
                        Return "Web URL|Web Title|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    Case "Site Content Types"
                        Return "Web URL|Web Title|Content Type|Description|Group|Document Template|Document Template URL|Read Only|Version|Column References"
                    Case "Site Permission Levels"
                        Return "Web URL|Web Title|Permission Level|Description|Permissions"
                    ' Ten columns. "Unique" and "Unique Ancestors" come before the group and user
                    ' columns, and "Members" is the last column.
                    Case "Site Permissions"
                        Return "Web URL|Web Title|Unique|Unique Ancestors|Groups/Users|Account Type|Description|Group Owner|Permission Levels|Members"
                    Case "Invited Users - Feature Status"
                        Return "Web URL|Web Title|Enterprise Site Collection Features|Enterprise Site Features|Account Display Name|Account Name|Account Type|Permission Levels"
                    Case "Content Alerts"
                        Return "Web URL|Web Title|List URL|List Name|Item Name|Alert Title|Owner|Set for|Alert Type|Alert Filter|Alert Frequency|Delivery Method(s)|Alert Status|Email Recipient|Alert Day|Alert Time"
                    Case "List Templates"
                        Return "Web URL|Web Title|List Template|Internal Name|Description|Document Template|Type|Base Type|Category Type|On Quick Launch|Is Custom Template"
                    Case "Site Templates"
                        Return "Web URL|Web Title|Category|Template Title|Description|Template Name|ID"
                    Case "Web Parts"
                        Return "Web URL|Web Title|Web Part Title|Web Part Name|Parent Folder|Author|Created Date|Last Modified By|Last Modified Date|Size (in KB)"
                    Case "Web Pages"
                        Return "Web URL|Web Title|Web Page Title|Web Page Url|Author|Web Part Title|Created On|Last Modified|Page Size (in KB)|Total Size (in KB)"
                    ' Fifteen columns. Deleted-by and created-by each get the same three-column
                    ' group (name, ID, e-mail), and "Size" is the last column.
                    Case "Recycle Bin Summary"
                        Return "Web URL|Web Title|Number of Items|ID|Item Name|Item Type|Original Location|Deleted Date|Deleted By|Deleted By ID|Deleted By Email|Created By|Created By ID|Created By Email|Size"
                    Case "Web Parts Utilization"
                        Return "Web URL|Web Title|Web Part Title|Web Part Name|Web Page Title|Web Page Url|Size (in KB)"
                    Case "Site Group Settings"
                        Return "Web URL|Web Title|Group Name|Account Type|Inherits Permission|View Membership|Edit Membership|Join/Leave Group|Auto Accept|Permission Levels"
                    Case "Site Columns"
                        Return "Web URL|Web Title|Column Name|Type Internal Name|Type Display Name|Group|Description|Required|Default Value|Enforce Unique Values|Push Changes To Lists|ReadOnly Field|Used In Web Content Types|Version"
                    ' Each audit header in this category ends with "Occurred|Performed By",
                    ' sometimes followed by "Performed By ID". The audited object's own columns
                    ' sit between the web columns and that ending.
                    Case "Audit Page Visits"
                        Return "Web URL|Web Title|Page URL|Occurred|Performed By"
                    Case "Audit Deleted Sites"
                        Return "Web URL|Web Title|Deleted Site|Occurred|Performed By"
                    Case "Audit Deleted Lists"
                        Return "Web URL|Web Title|Deleted List|Occurred|Performed By"
                    Case "Audit Search"
                        Return "Web URL|Web Title|Query|Search Scope|Occurred|Performed By"
                    Case "Audit Group Member Changes"
                        Return "Web URL|Web Title|Action Performed|User Name|Group Name|Occurred|Performed By"
                    Case "Site Features"
                        Return "Web URL|Web Title|Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Version"
                    Case "Site User Logon"
                        Return "Web URL|Web Title|Front-end Web Server|Client IP|User Name|Logon Date|Logon Time"
                    Case "Site Activity"
                        Return "Web URL|Web Title|First Activity Date|First Activity - User Name|First Activity - Transaction|Last Activity Date|Last Activity - User Name|Last Activity - Transaction"
                    Case "Regional Settings"
                        Return "Web URL|Web Title|Locale|Time Zone|Calendar|Alternate Calendar|Work Days|First Day of Week|First Week of Year|Start Time|End Time|Time Format"
                    Case "Site Workflows"
                        Return "Web URL|Web Title|Workflow Name|Initiator|Started On|Last Run|Workflow Status|Task Title|Task Assigned To|Due Date|Task Status|Outcome"
                    Case "Audit Permission Level Changes"
                        Return "Web URL|Web Title|Event|Audit Location|Permission Level ID|Permission Level|Old Base Permissions|New Base Permissions|Occurred|Performed By"
                    ' This header does not follow the category's usual "Web URL|Web Title" start.
                    ' It begins with "Occurred" and has "Audit URL" second, nine columns in all.
                    Case "Audit Permission Changes"
                        Return "Occurred|Audit URL|Event|Group/Users ID|Groups/Users|Old Permission|New Permission|Changes in Permission|Performed By"
                    Case "Audit Settings Changes"
                        Return "Web URL|Web Title|Occurred|Old Settings|New Settings|Performed By|Performed By ID"
                    Case "Audit Log Trimming"
                        Return "Web URL|Web Title|Number of Rows Deleted|Date Last Deleted|Occurred|Performed By|Performed By ID"
                    ' An unrecognised site report name returns an empty string.
                    Case Else
                        Return ""
                End Select
            ' Most list headers begin with "Web URL|Web Title", and many follow that with "Base
            ' Template|List Name".
            Case "List", "LIST"
                Select Case strReportName
                    ' Here "List Name" comes before "Base Template", while the general settings,
                    ' views, columns and permissions headers below put "Base Template" first. Code
                    ' that reads columns by position must follow each header's own order.
                    Case "List Summary"
                        Return "Web URL|Web Title|List Name|Base Template|Number of Columns|Number of Users|Number of Folders|Number of Items|List Size (in MB)|Author|Created Date|Last Modified Date|Last Item Deleted Date"
                    Case "List General Settings"
                        Return "Web URL|Web Title|Base Template|List Name|Description|Attachments Enabled|On Quick Launch Bar|Permission Inheritance|Versioning Enabled|Minor Versions Enabled|Folder Creation Enabled|RSS Enabled|EMail Enabled|Major Version Limit|Major With Minor Version Limit|Unique Role Assignments|Force Check Out|Allow Content Types|Allow Everyone To View Items|Is Site Assets Library|Throttling Enabled|Enforce Data Validation"
                    Case "List Views"
                        Return "Web URL|Web Title|Base Template|List Name|View Name|View Type|Default View|Allow Inline Editing|Allow Individual Item Checkboxes|Display Items in Batches|Number of Items to Display"
                    Case "List Columns"
                        Return "Web URL|Web Title|Base Template|List Name|Column Source|Column Name|Type|Description|Required|Default Value|Enforce Unique Values|ReadOnly Field|Version"
                    Case "File Types"
                        Return "Web URL|Web Title|Base Template|List Name|File Type|Count|Total Size (in MB)"
                    Case "List Permissions"
                        Return "Web URL|Web Title|Base Template|List Name|Groups/Users|Account Type|Description|Group Owner|Permission Levels|Group Members"
                    Case "List Item Summary"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Created By|Created Date|Modified By|Modified Date|Has Published Version|Content Type|Attachments|Size (in MB)"
                    Case "List Item Security"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Groups/Users|Permission Levels"
                    ' Both report names share the same nine-column header.
                    Case "Checked Out Documents", "Checked Out Documents (Library only)"
                        Return "Web URL|Web Title|Item URL|Created By|Created Date|Size (in MB)|Checked Out By|Checked Out Date|Check Out Status"
                    ' This header starts at "Item URL" and has no web or list columns. It has
                    ' eleven columns, ending with "Changed Field|Changed Value".
                    Case "Version History"
                        Return "Item URL|Latest Version|Number of Versions|Created By|Created Date|Version ID|Modified By|Modified Date|Size (in MB)|Changed Field|Changed Value"
                    Case "List Hits"
                        Return "Web URL|Web Title|List Name|Total Hits|Last 31 day hits|Last Accessed Date|Last Accessed Date Hits"
                    ' Uses the same Month1 to Month31 form as the site hit reports, and splitting
                    ' on "|" gives ten entries.
                    Case "List Hits - Monthly Usage"
                        Return "Web URL|Web Title|List Name|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    ' This is the only report whose header depends on an argument.
                    Case "List Visits"
                        ' With the flag True, the header has fourteen columns. Because Return
                        ' leaves the function here, the shorter header below is reached only when
                        ' the flag is False.
                        If blnParentListFirst Then
                            Return "Front-end Web Server|Web URL|Web Title|List Name|Item URL|Item ID|Total Visit Count|Item Name|Item Visit URL|Visit Count|Action|Visited By|Visited Date|Visited Time"
                        End If
                        ' The flag False gives eleven columns. It drops "Web URL", "Web Title" and
                        ' "List Name" and keeps "Front-end Web Server" followed by the item and
                        ' visit columns.
                        Return "Front-end Web Server|Item URL|Item ID|Total Visit Count|Item Name|Item Visit URL|Visit Count|Action|Visited By|Visited Date|Visited Time"
                    Case "List Workflow Settings"
                        Return "Web URL|Web Title|Base Template|List Name|Workflow Template|Workflow Name|Description|Created Date|Modified Date|Task List|History List|Allow Manual Start|Auto Start Workflow On Item Creation|Auto Start Workflow On Item Change|Permissions"
                    Case "List Workflow Status"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Workflow Status|Workflow Name|Initiator|Started On|Last Run|Task Title|Task Assigned To|Due Date|Task Status|Outcome"
                    Case "List Folders Security"
                        Return "Web URL|Web Title|Base Template|List Name|Folder Name|Folder URL|Groups/Users|Permission Levels"
                    ' The visited, updated, created, checked-in, checked-out, deleted and restored
                    ' audit reports all return the same eight-column header: list name, then item
                    ' URL, type and name, then "Occurred|Performed By".
                    Case "Audit Visited Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Updated Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Created Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    ' Nine columns. The single item columns are replaced by source URL and name
                    ' and destination URL and name.
                    Case "Audit Copied Items"
                        Return "Web URL|Web Title|List Name|Source URL|Source Item Name|Destination URL|Destination Item Name|Occurred|Performed By"
                    Case "Audit Renamed Items"
                        Return "Web URL|Web Title|List Name|Old Name|New Name|Occurred|Performed By"
                    Case "Audit Checked-In Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Checked-Out Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Deleted Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Restored Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Profile Changed"
                        Return "Web URL|Web Title|List Name|Content Type Name|Group Name|Occurred|Performed By"
                    ' The newly added and last modified headers both have eight columns, with a
                    ' user-name column and a display-name column for the acting user.
                    Case "Newly Added Items"
                        Return "Web URL|Web Title|Item URL|Item Name|Created By - User Name|Created By - Display Name|Created Date|Size (in MB)"
                    Case "Last Modified Items"
                        Return "Web URL|Web Title|Item URL|Item Name|Modified By - User Name|Modified By - Display Name|Modified Date|Size (in MB)"
                    ' Twelve columns. Deleted, created and last-modified users each get a
                    ' user-name column, and only the deleting user also gets a display-name
                    ' column.
                    Case "Last Deleted Items"
                        Return "Web URL|Web Title|Item URL|Item Name|Deleted By - User Name|Deleted By - Display Name|Deleted Date|Created By - User Name|Created Date|Last Modified By - User Name|Last Modified Date|Size (in MB)"
                    ' Fourteen columns. The first-activity group lists "Item Name" before "Item
                    ' URL", while the last-activity group lists "Item URL" first. Code that fills
                    ' these columns by position must follow each group's order as written.
                    Case "List Activity"
                        Return "Web URL|Web Title|List URL|List Name|First Activity - Item Name|First Activity - Item URL|First Activity Date|First Activity - User Name|First Activity - Transaction|Last Activity - Item URL|Last Activity - Item Name|Last Activity Date|Last Activity - User Name|Last Activity - Transaction"
                    Case "List Transaction"
                        Return "Web URL|Web Title|Item URL|Item Name|Transaction|Transaction Date|Performed By - User Name|Performed By - Display Name|Size (in MB)"
                    ' Nine columns. This is the shared eight-column audit item header with
                    ' "Action" added just before "Occurred".
                    Case "Audit Item Actions"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Action|Occurred|Performed By"
                    ' Eleven columns. "Event Name" and "Event Data" come before "Occurred", and
                    ' "Performed By ID" is added at the end.
                    Case "Audit Custom Events"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Event Name|Event Data|Occurred|Performed By|Performed By ID"
                    ' An unrecognised list report name returns an empty string.
                    Case Else
                        Return ""
                End Select
            ' This category reuses two list report names so that they can also be reached under
            ' "Security" or "SECURITY".
            Case "Security", "SECURITY"
                Select Case strReportName
                    ' This text is identical to the "List Permissions" header in the list
                    ' category, so a change to one header will not reach the other.
                    Case "List Permissions"
                        Return "Web URL|Web Title|Base Template|List Name|Groups/Users|Account Type|Description|Group Owner|Permission Levels|Group Members"
                    ' This text is identical to the "List Item Security" header in the list
                    ' category, with eight columns, and the two copies must be edited together.
                    Case "List Item Security"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Groups/Users|Permission Levels"
                    ' The security category lists only two report names, and any other name
                    ' returns "".
                    Case Else
                        Return ""
                End Select
            ' A category name that matches no branch returns an empty string, whatever the report
            ' name is.
            Case Else
                Return ""
        End Select
    End Function
End Class
