' Maps a report category and report name to the report's column headings, returned as one
' '|'-separated string. Most category and name pairs return a fixed string. Two cases build the
' headings at run time. "Managed Metadata Collection" asks GetManagedMetadataFormatFields when a
' URL is given. "List Item Metadata" opens the list at the report URL and builds headings from a
' view's fields or from a content type's visible fields. Each computed case stores a non-empty
' result in a shared field (managedMetadataFieldsCollection or listItemMetadataFieldsCollection).
' The list case also writes the URL and view into common's report settings before it reads them
' back, so those values carry over to later calls. Any category or name that matches no case gives
' an empty string.
Imports System
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports System.Globalization
Imports System.Collections
Imports System.Text.RegularExpressions
Imports Microsoft.SharePoint.WebControls
Imports System.Web.HttpServerUtility
Imports System.DirectoryServices
Imports System.Threading


Partial Public Class DataTableOperations

#Region "GetFields()"
    ''' <summary>
    ''' Every match is exact and case-sensitive. Only the listed spellings are accepted, so
    ''' "WEBAPPLICATION" matches but "Web application" falls to the outer Case Else and returns "".
    ''' isPRTask only changes "List Visits". url is used only by the two computed cases, view only
    ''' by "List Item Metadata", and metadataFormat only decides how "List Item Metadata" chooses
    ''' its columns. For example, GetFields("Site", "Site Features") returns eight headings, from
    ''' "Web URL" through "Version".
    ''' </summary>
    Public Shared Function GetFields(ByVal reportCategory As String, ByVal reportName As String, Optional ByVal isPRTask As Boolean = True, Optional ByVal url As String = "", Optional ByVal view As String = "", Optional ByVal metadataFormat As String = "") As String
        ' Each category accepts two spellings, a spaced title form and an all-capitals form.
        ' Within a category the report name then chooses the heading string.
        Select Case reportCategory
            Case "Web Application", "WEBAPPLICATION"
                ' Report names must match the text exactly, including spaces, hyphens and
                ' capitals. Any other name reaches this block's Case Else and gives an empty
                ' string.
                Select Case reportName
                    Case "Web Application Summary"
                        ' Headings are separated by '|' with no trailing separator, so this string
                        ' holds 15 headings, from "Web Application" to "Content Databases".
                        Return "Web Application|Version|Host Name|Port Number|Zone|Allow Anonymous|Authentication Mode|Authentication Provider|Use Secure Sockets Layer|Application Pool Name|Application Pool Status|Identity Type|User Name|Number of Content Databases|Content Databases"
                    Case "Site Collection Summary"
                        Return "Web Application|Site Collection URL|Created Date|Last Item Modified Date|Last Content Modified Date|Last Security Modified Date|Primary Owner Name|Primary Owner Display Name|Primary Owner E-Mail|Secondary Owner Name|Secondary Owner Display Name|Secondary Owner E-Mail|Number of sub-webs|Number of Users|Number of Groups|Number of Alerts|Automatically Trim the Audit Log|Audit Log Trimming Retention Period|Content Database Name"
                    Case "Site Collection Quotas and Locks"
                        Return "Web Application|Site URL|Owner Login Name|Quota Template|Storage Maximum Level (in MB)|Current Storage Used (in MB)|Storage Warning Level (in MB)|Read Locked|Write Locked"
                    Case "Web Application Use Confirmation and Deletion"
                        Return "Web Application|Send Unused Site Collection E-Mail Notification|Send Notifications After (in days)|Unconfirmed Site Collection Deletion Enabled|Number of Notifications Before Deletion"
                    Case "Self Service Site Management"
                        Return "Web Application|Self Service Site Creation Enabled|Require Secondary Contact"
                    Case "Web Application General Settings"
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
                    ' Unlike most reports in this category, this heading list starts with the
                    ' front-end server column, and "Web Application" comes second.
                    Case "Page Visits"
                        Return "Front-end Web Server|Web Application|Site URL|Page URL|User|Client IP Address|Visited Date"
                    Case "Site Collection Workflow Templates"
                        Return "Web Application|Site URL|Workflow Template Name|Description|Associations|In Progress"
                    Case "Site Collection Administrators"
                        Return "Web Application|Site Collection URL|Created Date|Admin Type|Admin Name|Admin Login Name|Admin E-Mail"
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
                    Case "Alternate Access Mappings"
                        Return "Web Application|Internal URL|URL Zone|Public URL for Zone"
                    ' The external-resource variant returns the same four headings as "Alternate
                    ' Access Mappings" above.
                    Case "Alternate Access Mappings - External Resource"
                        Return "Web Application|Internal URL|URL Zone|Public URL for Zone"
                    Case "Authentication Providers"
                        Return "Web Application|Zone|Allow Anonymous|Authentication Mode|Allow Client Object Model Requires Use RemoteAPIs Permission|Enable Client Integration|Disable Kerberos|Allow Use Basic Authentication"
                    ' This report is listed under the Web Application category, yet its headings
                    ' have no "Web Application" column and start directly with the feature name.
                    Case "Farm Features"
                        Return "Feature Name|Feature Folder Name|Description|Action Dependency Feature|Hidden|Version"
                    Case "Sandboxed Solutions"
                        Return "Web Application|Site Collection URL|Solution Name|Solution Id|Solution Status|Total Average Resource Usage(Last 14 days)|Total Current Resource Usage(Today)"
                    ' This is the only Web Application report whose headings can change at run
                    ' time. The url argument decides whether they are computed or come from the
                    ' fixed template below.
                    Case "Managed Metadata Collection"

                        ' A non-empty url always takes the computed path and returns from inside
                        ' this block, so the fixed template is used only when url is left at its
                        ' default "".
                        If (url <> "") Then

                            ' The URL, the literal "Fields" and 0 are passed on, and CStr turns
                            ' whatever comes back into the heading string.
                            Dim ManagedMetadataFields = CStr(GetManagedMetadataFormatFields(url, "Fields", 0))

                            ' The shared field is updated only for a non-empty result, so an empty
                            ' computation leaves the previously stored headings in place.
                            If (ManagedMetadataFields <> "") Then

                                managedMetadataFieldsCollection = ManagedMetadataFields

                            End If

                            ' The computed string is returned even when it is empty. The template
                            ' below is not used as a fallback once a URL was supplied.
                            Return ManagedMetadataFields

                        End If

                        ' The literal "." entries stand in for the repeated term levels between
                        ' "Term Level 2" and "Term Level n". Split on '|', this template has 10
                        ' entries, three of which are ".".
                        Return "Web Application|Available Service Applications|Group|Term Set|Term Level 1|Term Level 2|.|.|.|Term Level n"

                    Case "Managed Paths"
                        Return "Web Application|Number of Managed Paths|Managed Path Name|Managed Path Type"
                    Case Else
                        ' An unknown Web Application report name gives an empty string rather than
                        ' an error.
                        Return ""
                End Select
            ' Site reports mostly start with "Web URL|Web Title". The audit, effective-permission
            ' and inventory reports below start with other columns.
            Case "Site", "SITE"
                Select Case reportName
                    Case "Site Summary"
                        Return "Web URL|Web Title|Author|Created Date|Last Item Modified Date|Web Size (in MB)|Cumulative Size (in MB)|Number of sub-webs|Number of Users|Number of Groups|Number of Lists|Number of Alerts|Number of Content Types|Number of Site Columns"
                    Case "Site Settings"
                        Return "Web URL|Web Title|Description|Time Zone|Theme|Template|Quick Launch Enabled|Tree View Enabled|RSS Enabled|Master Page Reference Enabled|Master Page URL"
                    Case "Site Security"
                        Return "Web URL|Web Title|Allow Anonymous Access|Anonymous State|Allow Unsafe Updates|Authentication Mode|Has External Security Provider|Inherits Role Assignments|Inherits Role Definitions|Request Access Enabled|Request Access E-Mail"
                    Case "Page Hits"
                        Return "Web URL|Web Title|File URL|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"
                    Case "Page Hits - Monthly Usage"
                        ' As in the managed metadata template, "Month2|.|.|.|Month31" uses "."
                        ' entries in place of the month columns between Month2 and Month31. The
                        ' string therefore has 11 entries, not 35.
                        Return "Web URL|Web Title|Page URL|Last Accessed Date|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    Case "Site Visitors"
                        Return "Web URL|Web Title|User|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"
                    Case "Site Visitors - Monthly Usage"
                        Return "Web URL|Web Title|User|Last Accessed Date|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    Case "Site Hits Summary"
                        Return "Web URL|Web Title|Total Hits|Last 31 day hits|Recent Day|Recent Day Hits"
                    Case "Site Hits Summary - Monthly Usage"
                        Return "Web URL|Web Title|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    Case "Site Content Types"
                        Return "Web URL|Web Title|Content Type|Description|Group|Document Template|Document Template URL|Read Only|Version|Column References"
                    Case "Site Permission Levels"
                        Return "Web URL|Web Title|Permission Level|Description|Permissions"
                    Case "Site Permissions"
                        Return "Web URL|Web Title|Unique|Unique Ancestor|Groups/Users|Account Type|Description|Group Owner|Permission Levels|Members"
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
                    Case "Recycle Bin Summary"
                        Return "Web URL|Web Title|Number of Items|ID|Item Name|Item Type|Original Location|Deleted Date|Deleted By|Deleted By ID|Deleted By Email|Created By|Created By ID|Created By Email|Size"
                    Case "Web Parts Utilization"
                        Return "Web URL|Web Title|Web Part Title|Web Part Name|Web Page Title|Web Page Url|Size (in KB)"
                    Case "Site Group Settings"
                        Return "Web URL|Web Title|Group Name|Inherits Permission|View Membership|Edit Membership|Join/Leave Group|Auto Accept|Permission Levels"
                    Case "Site Columns"
                        Return "Web URL|Web Title|Column Name|Type Internal Name|Type Display Name|Group|Description|Required|Default Value|Enforce Unique Values|Push Changes To Lists|ReadOnly Field|Used In Web Content Types|Version"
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
                    Case "Audit Permission Changes"
                        ' This audit report starts with "Occurred" and uses "Audit URL" instead of
                        ' the usual "Web URL|Web Title" pair.
                        Return "Occurred|Audit URL|Event|Group/Users ID|Groups/Users|Old Permission|New Permission|Changes in Permission|Performed By"
                    Case "Audit Settings Changes"
                        Return "Web URL|Web Title|Occurred|Old Settings|New Settings|Performed By|Performed By ID"
                    Case "Audit Log Trimming"
                        Return "Web URL|Web Title|Number of Rows Deleted|Date Last Deleted|Occurred|Performed By|Performed By ID"
                    Case "Site Usage Summary"
                        Return "Web URL|Web Title|Created Date|Modified Date|Number of sub-webs|Number of lists|Number of list items|Storage (MB)|Total Page Views|Total Hits|Number of visited users|User|User Hits"
                    Case "Effective Permissions of sites"
                        ' The effective-permission reports put the user or group first. The site
                        ' URL and title follow it.
                        Return "User/Group|Web URL|Web Title|Account Type|Permission inherited from|Permission levels|Description"
                    Case "Site Collection Inventory"
                        Return "Site Title|Site URL|Created Date|Modified Date|UI version|Description|Cumulative size (MB)|Number of sub-webs|Number of site groups|Number of lists|Number of Content types|Group Name|Group Members"
                    Case "Site Inventory"
                        Return "Site Title|Site URL|Created Date|Modified Date|Description|Number of columns|Number of sub-webs|Number of lists|Number of groups|Number of Content types|Permission Type|Permission Level|Groups/Users"

                    ' An unknown Site report name gives an empty string.
                    Case Else
                        Return ""

                End Select
            ' List reports mostly start with "Web URL|Web Title". Several also carry "Base
            ' Template" and "List Name" before the report-specific columns.
            Case "List", "LIST"
                Select Case reportName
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
                        Return "Web URL|Web Title|Base Template|List Name|Account Type|Groups/Users|Display Name|Full Name|Designation|Company Name|Description|Group Owner|Permission Levels|Group Members"
                    Case "List Item Summary"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Created By|Created Date|Modified By|Modified Date|Has Published Version|Content Type|Attachments|Size (in MB)"
                    Case "List Item Security"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Groups/Users|Permission Levels"
                    ' Two report names share one case, so the library-only variant returns exactly
                    ' the same nine headings.
                    Case "Checked Out Documents", "Checked Out Documents (Library only)"
                        Return "Web URL|Web Title|Item URL|Created By|Created Date|Size (in MB)|Checked Out By|Checked Out Date|Check Out Status"
                    Case "Version History"
                        Return "Item URL|Latest Version|Number of Versions|Created By|Created Date|Version ID|Modified By|Modified Date|Size (in MB)|Changed Field|Changed Value"
                    Case "List Hits"
                        Return "Web URL|Web Title|List URL|List Name|Total Hits|Last 31 day hits|Last Accessed Date|Last Accessed Date Hits"
                    Case "List Hits - Monthly Usage"
                        Return "Web URL|Web Title|List Name|Total Hits|Month1 (Current Month)|Month2|.|.|.|Month31"
                    ' This is the only fixed report whose headings depend on an argument.
                    Case "List Visits"

                        ' isPRTask defaults to True. Without the argument the result has 14
                        ' headings, including Web URL, Web Title and List Name. Passing False
                        ' drops those three and leaves 11.
                        If isPRTask = True Then
                            Return "Front-end Web Server|Web URL|Web Title|List Name|Item URL|Item ID|Total Visit Count|Item Name|Item Visit URL|Visit Count|Action|Visited By|Visited Date|Visited Time"
                        Else
                            Return "Front-end Web Server|Item URL|Item ID|Total Visit Count|Item Name|Item Visit URL|Visit Count|Action|Visited By|Visited Date|Visited Time"
                        End If

                    Case "List Workflow Settings"
                        Return "Web URL|Web Title|Base Template|List Name|Workflow Template|Workflow Name|Description|Created Date|Modified Date|Task List|History List|Allow Manual Start|Auto Start Workflow On Item Creation|Auto Start Workflow On Item Change|Permissions"
                    Case "List Workflow Status"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Workflow Status|Workflow Name|Initiator|Started On|Last Run|Task Title|Task Assigned To|Due Date|Task Status|Outcome"
                    Case "List Folders Security"
                        Return "Web URL|Web Title|Base Template|List Name|Folder Name|Folder URL|Groups/Users|Permission Levels"
                    Case "Audit Visited Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By|Display Name|Full Name|Designation|Company Name"
                    Case "Audit Updated Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
                    Case "Audit Created Items"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Occurred|Performed By"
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
                    Case "Newly Added Items"
                        Return "Web URL|Web Title|Item URL|Item Name|Created By - User Name|Created By - Display Name|Created Date|Size (in MB)"
                    Case "Last Modified Items"
                        Return "Web URL|Web Title|Item URL|Item Name|Modified By - User Name|Modified By - Display Name|Modified Date|Size (in MB)"
                    Case "Last Deleted Items"
                        Return "Web URL|Web Title|Item URL|Item Name|Deleted By - User Name|Deleted By - Display Name|Deleted Date|Created By - User Name|Created Date|Last Modified By - User Name|Last Modified Date|Size (in MB)"
                    Case "List Activity"
                        Return "Web URL|Web Title|List URL|List Name|First Activity - Item Name|First Activity - Item URL|First Activity Date|First Activity - User Name|First Activity - Transaction|Last Activity - Item URL|Last Activity - Item Name|Last Activity Date|Last Activity - User Name|Last Activity - Transaction"
                    Case "List Transaction"
                        Return "Web URL|Web Title|Item URL|Item Name|Transaction|Transaction Date|Performed By - User Name|Performed By - Display Name|Size (in MB)"
                    Case "Audit Item Actions"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Action|Occurred|Performed By"
                    Case "Audit Custom Events"
                        Return "Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Event Name|Event Data|Occurred|Performed By|Performed By ID"
                    Case "Effective Permissions of lists"
                        Return "User/Group|Web URL|Web Title|List Name|Account Type|Permission inherited from|Permission levels|Description"
                    Case "Effective Permissions of list items"
                        Return "User/Group|Web URL|Web Title|List Name|Item URL|Item Type|Item Name|Account Type|Permission inherited from|Permission levels|Description"
                    Case "List Inventory"
                        Return "List Title|List URL|Description|Created Date|Modified Date|List Template|Base Type|Number of List Items|File Type|Number of Columns|Permission Type|Permission Level|Groups/Users"
                    Case "List Item Inventory"
                        Return "List Name|List Item URL|List Item ID|List Item Title|Author|Created Date|Editor|Modified Date|File Directory|File Type|Version|File Size (in MB)|Permission Type|Permission Level|Groups/Users"

                    ' This case reads live list data. It depends on common.GReportURL and
                    ' common.GReportViewName, which may be left over from an earlier call when url
                    ' or view is empty.
                    Case "List Item Metadata"
                        ' The six fixed headings end with '|', and each later heading is added as
                        ' "name|". The single trailing separator is cut off near the end of the
                        ' Try.
                        Dim columns As String = "Web URL|Web Title|List URL|List Name|Item URL|Item Name|"
                        'Retrieving Fields
                        Dim fieldCollection As SPFieldCollection
                        ' The Hashtable is used only as a set to detect repeated headings. Its
                        ' values are always "".
                        Dim hashTable As Hashtable
                        ' The queue keeps the order in which headings were accepted, which the
                        ' Hashtable does not. It is this order that goes into the output.
                        Dim TempQueue As Queue
                        ' Only a non-empty url replaces the shared report URL. An empty url makes
                        ' this call use whatever an earlier call stored.
                        If Not url = "" Then
                            common.GReportURL = url
                        End If
                        ' As with the URL, an empty view keeps the previously stored view name.
                        ' That stored value is then used as the view or content type name.
                        If Not view = "" Then
                            common.GReportViewName = view
                        End If
                        
                        ' This lookup sits outside the Try below, so anything thrown while getting
                        ' the list or its fields reaches the caller. Failures after this point are
                        ' logged and then passed on to the caller.
                        Dim list As SPList = GetListFromGivenURL(common.GReportURL)
                        fieldCollection = list.Fields
                        ' viewName starts as the requested name. The view loops below may replace
                        ' it with the matching view's actual title.
                        Dim viewName As String = common.GReportViewName
                        ' Any exception from here on is logged and rethrown, so no partial
                        ' heading string is returned or stored.
                        Try
                            'Used to Retrieve the View Fields

                            Dim viewColl As SPViewCollection = list.Views

                            ' This stays Nothing when no view matches. That decides which branch
                            ' below builds the columns.
                            Dim viewFields As SPViewFieldCollection = Nothing
                            ' A view name of "Default" (any case) or an empty name means the
                            ' list's default view. Any other name is matched against view titles.
                            ' A Nothing viewName equals neither and goes to the title search.
                            If String.Equals(viewName, "Default", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(viewName, "") Then
                                ' The loop does not stop at a match, so if more than one view
                                ' reported DefaultView the last one would be used.
                                For Each listView As SPView In viewColl
                                    If listView.DefaultView = True Then
                                        ' The name is replaced by the real title, so later log
                                        ' messages show the default view's own title rather than
                                        ' "Default".
                                        viewName = listView.Title
                                        viewFields = listView.ViewFields
                                    End If
                                Next
                            Else
                                ' Titles are compared without regard to case. When several views
                                ' share a title the last match wins, because the loop keeps going.
                                For Each listView As SPView In viewColl
                                    If String.Equals(listView.Title, viewName, StringComparison.InvariantCultureIgnoreCase) Then
                                        ' Copying the stored title normalises the casing. For
                                        ' example, a request for "all items" becomes the view's
                                        ' own spelling.
                                        viewName = listView.Title
                                        viewFields = listView.ViewFields
                                    End If
                                Next
                            End If

                            'Checking View Availability
                            hashTable = New Hashtable()
                            TempQueue = New Queue()
                            ' This counter builds the numeric suffix for a repeated heading. It is
                            ' reset after each repeat, so it is never more than 1 when passed on.
                            Dim validationCount As Integer = 0
                            Dim validName As String = ""
                            ' The view branch runs only when a view was found and metadataFormat
                            ' is exactly "View" (case-sensitive). If a view was found but the
                            ' format is anything else, neither branch runs. The result is then
                            ' just the six fixed headings plus "Version".
                            If viewFields IsNot Nothing And String.Equals(metadataFormat, "View") Then
                                Try
                                    Dim columnDisplayName As String = ""
                                    ' The count is read once before the loop. The indexes run from
                                    ' 0 to count - 1, and an empty view skips the loop.
                                    Dim viewFieldCount As Integer = viewFields.Count
                                    For viewFieldLoopCount As Integer = 0 To viewFieldCount - 1
                                        ' Each view field name and the list are passed to
                                        ' GetFieldDisplayName, so the headings use the names it
                                        ' returns in the view's field order.
                                        columnDisplayName = GetFieldDisplayName(viewFields(viewFieldLoopCount), list)
                                        Try
                                            ' Hashtable.Add throws for a key already present, so a
                                            ' repeated display name lands in the Catch. It is not
                                            ' added twice.
                                            hashTable.Add(columnDisplayName, "")
                                            TempQueue.Enqueue(columnDisplayName)

                                        Catch ex1 As Exception
                                            ' A repeat is renamed with a suffix. For example, a
                                            ' second "Status" column becomes "Status_1". That name
                                            ' is then handed to checkValidNames with the queue,
                                            ' the counter and the table.
                                            validationCount = validationCount + 1
                                            columnDisplayName = columnDisplayName + "_" + validationCount.ToString()
                                            validName = checkValidNames(columnDisplayName, TempQueue, validationCount, hashTable)

                                            ' The counter is set back to 0, so the next repeated
                                            ' name again starts from "_1".
                                            validationCount = 0
                                        End Try
                                    Next
                                    'Building Collection for possible Display Name
                                    For Each element As String In TempQueue
                                        columns = columns + element + "|"
                                    Next
                                    ' In this branch a view was found, so an empty table means its
                                    ' fields produced no headings. The message still reports the
                                    ' view as not found.
                                    If (hashTable.Count = 0) Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetFields()", "The Given View '" + viewName + "' is Not Found for the list '" + list.Title + "'")
                                    End If
                                Catch ex2 As Exception
                                    ' The rethrow keeps the original exception and stack. The
                                    ' outer Catch then logs its message and throws it again.
                                    Throw

                                End Try
                            ElseIf viewFields Is Nothing And Not String.Equals(metadataFormat, "View") Then
                                Dim contentFieldCollection As SPFieldCollection = Nothing
                                ' Content type names are compared without regard to case, and the
                                ' last match wins because the loop does not stop.
                                For Each ct As SPContentType In list.ContentTypes
                                    If String.Equals(ct.Name, viewName, StringComparison.InvariantCultureIgnoreCase) Then
                                        contentFieldCollection = ct.Fields
                                    End If
                                Next
                                ' If no content type matched, no headings are added here, and the
                                ' empty table below leads to the not-found log entry.
                                If contentFieldCollection IsNot Nothing Then
                                    For Each field As SPField In contentFieldCollection
                                        ' Hidden fields are left out, so the headings follow the
                                        ' content type's visible fields in collection order.
                                        If field.Hidden = False Then
                                            Dim displayName As String = ""
                                            Try
                                                ' Field titles are deduplicated the same way as view
                                                ' fields. A second "Title" throws on Add and is
                                                ' renamed "Title_1" before being passed to
                                                ' checkValidNames.
                                                hashTable.Add(field.Title, "")
                                                TempQueue.Enqueue(field.Title)
                                            Catch ex1 As Exception
                                                validationCount = validationCount + 1
                                                displayName = field.Title + "_" + validationCount.ToString()
                                                validName = checkValidNames(displayName, TempQueue, validationCount, hashTable)

                                                ' Resetting the counter means every repeated title
                                                ' gets the "_1" suffix when it is renamed here.
                                                validationCount = 0
                                            End Try
                                        End If
                                    Next
                                End If

                                ' The accepted titles are appended in queue order, each followed
                                ' by '|'.
                                For Each element As String In TempQueue
                                    columns = columns + element + "|"
                                Next
                                ' An empty table here means no content type matched the name, or
                                ' the one that matched had no visible fields.
                                If (hashTable.Count = 0) Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetFields()", "The Given Content Type '" + viewName + "' is Not Found for the list '" + list.Title + "'")
                                End If
                            End If

                            ' This check runs whichever branch was taken. The message depends on
                            ' metadataFormat, and any format other than "View" or "ContentType"
                            ' writes nothing here.
                            If (hashTable.Count = 0) Then
                                If String.Equals(metadataFormat, "View") Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetFields()", "The Given View '" + viewName + "' is Not Found for the list '" + list.Title + "'")
                                ElseIf String.Equals(metadataFormat, "ContentType") Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetFields()", "The Given Content type '" + viewName + "' is Not Found for the list '" + list.Title + "'")
                                End If
                            End If

                            ' A "Version" heading is added unless one was already collected.
                            ' Hashtable string keys compare case-sensitively, so a column named
                            ' "version" would not stop this.
                            If Not (hashTable.Contains("Version")) Then
                                columns = columns + "Version|"
                            End If
                            ' columns always contains at least the six fixed headings, so
                            ' LastIndexOf finds a '|'. For example, "...|Item Name|Version|"
                            ' becomes "...|Item Name|Version".
                            columns = columns.Substring(0, columns.LastIndexOf("|"))
                        Catch ex As Exception
                            ' Only the message is logged. Throw then passes the same exception on
                            ' with its stack, so the caller sees the original failure.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetFields()", ex.Message)
                            Throw

                        Finally
                            ' GetListFromGivenURL leaves the list's web and site open for this use.
                            list.ParentWeb.Dispose()
                            list.ParentWeb.Site.Dispose()
                        End Try

                        ' Only a non-empty heading string replaces the shared list-metadata
                        ' headings. An empty one leaves the earlier value in place.
                        If (columns <> "") Then

                            listItemMetadataFieldsCollection = columns

                        End If

                        ' The returned string is the same one just stored in the shared field.
                        Return columns
                    ' An unknown List report name gives an empty string.
                    Case Else
                        Return ""

                End Select

                
            ' The Security category repeats two List report names. Its "List Permissions" has 10
            ' headings, where the List version has 14 with Display Name, Full Name, Designation
            ' and Company Name, and a different column order. "List Item Security" is the same in
            ' both.
            Case "Security", "SECURITY"
                Select Case reportName
                    Case "List Permissions"
                        Return "Web URL|Web Title|Base Template|List Name|Groups/Users|Account Type|Description|Group Owner|Permission Levels|Group Members"
                    Case "List Item Security"
                        Return "Web URL|Web Title|Base Template|List Name|Item URL|Item Name|Groups/Users|Permission Levels"
                    Case Else
                        Return ""
                End Select
            ' An unrecognised category, including a spelling that differs only in case, gives an
            ' empty string.
            Case Else
                Return ""
        End Select

    End Function
#End Region

End Class
