' Drops a task's SQL Server working tables and holds the fixed catalogue of report categories and
' report names. clearTaskTable opens its own connection and resolves the report's base table name
' through GetTableName. It then drops that table and its helper tables, all named with the same
' task suffix, and deletes the matching TaskDetailsTable row. DropRequestedTable and
' ClearFilterTable do narrower drops and row deletes on a connection the caller already has. The
' catalogue functions match a category spelled either in title case or in upper case, and return
' ';'-joined text. GetReports and GetReportsFor2007 both read and reset the shared
' isCustomReportButtonClicked flag, so the flag affects only the next Usage Reports lookup.
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports Pelvera.Office.Application.Logging

Partial Public Class DataTableOperations
    ''' <summary>
    ''' Every physical table name is a base name followed by the TaskTablename suffix, so each
    ''' task's tables stay apart; with the default "" suffix the base tables themselves are dropped.
    ''' Example: base name "PageHitsTable" with suffix "_T5" drops PageHitsTable_T5 and the
    ''' TaskDetailsTable row for "_T5", then UserPermErrorTable_T5 if it exists, then
    ''' UsageHitsTable_T5 and ListOfURL_T5.
    ''' </summary>
    Public Shared Sub clearTaskTable(ByVal databaseName As String, ByVal reportName As String, ByVal reportCategory As String, Optional ByVal isTempTask As Boolean = False, Optional ByVal taskName As String = "", Optional ByVal TaskTablename As String = "")
        Dim cn As SqlConnection = Nothing
        Dim tableName As String = ""
        ' The final argument is only a label handed to OpenConnection; isTempTask and taskName are
        ' passed through unchanged.
        cn = OpenConnection(databaseName, isTempTask, taskName, "clearTaskTable-OpenCn")
        ' The base name comes from the category and report pair, and the branch chain below picks
        ' the helper tables by comparing against this exact string.
        tableName = GetTableName(reportCategory, reportName)

        ' If no open connection came back, the whole method does nothing and raises nothing.
        If cn IsNot Nothing AndAlso cn.State = ConnectionState.Open Then

            ' The drop is guarded by an existence check, and the TaskDetailsTable row is removed
            ' only when the main table existed.
            If DoesTableExistsInDatabase(cn, tableName & TaskTablename, "clearTaskTable()") Then
                ExecuteQuery("Drop table " & tableName & TaskTablename, cn, "")
                Try
                    ' Single quotes in the suffix are doubled so it stays a valid SQL string
                    ' literal. This delete sits in its own Try, so a failure is logged and the
                    ' helper-table drops below still run; the drop above is outside that Try.
                    ExecuteQuery("DELETE FROM TaskDetailsTable Where TaskTableName='" & Replace(TaskTablename, "'", "''") & "'", cn, "")
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "clearTaskTable()", ex.Message)
                End Try
            End If

            ' This companion table is checked and dropped on its own, whether or not the main
            ' table existed.
            If DoesTableExistsInDatabase(cn, "UserPermErrorTable" & TaskTablename, "clearTaskTable()") Then
                ExecuteQuery("Drop table UserPermErrorTable" & TaskTablename, cn, "clearTaskTable()")
            End If

            ' The helper drops below run without an existence check, so a missing helper table is
            ' left to ExecuteQuery's handling.
            If tableName = "SiteHitsSummaryTable" Then

                ' The site hits summary has the widest helper set: this table plus the three that
                ' the site usage reports also use.
                ExecuteQuery("Drop table SiteUsageTempTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table UsageHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  UsersTotalHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  ListOfURL" & TaskTablename, cn, "")

            ElseIf tableName = "WebPartsUtilizationTable" Then

                ' Web parts utilization uses its own pair of page and part tables and none of the
                ' usage helper tables.
                ExecuteQuery("Drop table WebPagesTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table WebPartsTable" & TaskTablename, cn, "")

            ElseIf tableName = "SiteUsageTable" Or tableName = "SiteVisitorsTable" Then

                ' Site usage and site visitors share the same three helper tables.
                ExecuteQuery("Drop table UsageHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  UsersTotalHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  ListOfURL" & TaskTablename, cn, "")

            ElseIf tableName = "PageHitsTable" Then

                ' Page hits needs only the usage hits table and the URL list.
                ExecuteQuery("Drop table UsageHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  ListOfURL" & TaskTablename, cn, "")

            ElseIf tableName = "ListHitsTable" Then

                ' List hits uses the same two helpers as page hits.
                ExecuteQuery("Drop table UsageHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  ListOfURL" & TaskTablename, cn, "")
            ElseIf tableName = "PageHitsMonthlyUsage" Or tableName = "SiteHitsSummaryMonthlyUsage" Or tableName = "SiteVisitorsMonthlyUsage" Or tableName = "ListHitsMonthlyUsage" Then
                ' All four monthly-usage tables share the same two helpers as page hits and list
                ' hits.
                ExecuteQuery("Drop table UsageHitsTable" & TaskTablename, cn, "")
                ExecuteQuery("Drop table  ListOfURL" & TaskTablename, cn, "")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns True when objcn is Nothing, and also after a successful drop. A closed connection or
    ''' a missing table reaches the end with no Return and yields False. The ByRef connection is
    ''' never reassigned here.
    ''' </summary>
    Public Shared Function DropRequestedTable(ByRef objcn As SqlConnection, ByVal tableName As String) As Boolean

        ' A missing connection counts as success, so the caller sees nothing left to drop.
        If objcn Is Nothing Then
            Return True
        End If
        ' The non-short-circuit And reads objcn.State even when the first test fails. It never
        ' sees Nothing here only because that case already returned above, so the guard must stay
        ' first.
        If objcn IsNot Nothing And objcn.State = ConnectionState.Open Then
            If DoesTableExistsInDatabase(objcn, tableName, "DropRequestedTable()") Then
                ' After the drop the function returns True. Other paths reach End Function with
                ' no Return, so they yield False, the Boolean default.
                ExecuteQuery("Drop table " & tableName, objcn, "")
                Return True
            End If
        End If
    End Function


    ''' <summary>
    ''' Empties tables by deleting rows rather than dropping them. TaskTableName is not a parameter
    ''' here, so the suffix for the last table comes from state outside this method.
    ''' </summary>
    Public Shared Sub ClearFilterTable(ByRef objCn As Object)
        Try
            ' The two unsuffixed tables are cleared without an existence check. If either delete
            ' throws, the Catch logs it and the remaining steps are skipped.
            ExecuteQuery("DELETE FROM FilterTable", objCn, "ClearFilterTable()")
            ExecuteQuery("DELETE FROM UserPermErrorTable", objCn, "ClearFilterTable()")
            ' Only the suffixed error-description table is checked before its rows are deleted.
            If DoesTableExistsInDatabase(objCn, "UserErrorDescriptionTable" & TaskTableName, "") Then
                ExecuteQuery("Delete from UserErrorDescriptionTable" & TaskTableName, objCn, "CollectListReportData()-Delete UserErrorDescriptionTable records")

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ClearListTables()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the report categories.
    ''' </summary>
    ''' <returns>Returns the report Categories.</returns>
    Public Shared Function GetReportCategories() As String
        ' Six entries are separated by ';', and each has three '|' fields: display name, a number,
        ' and the upper-case name. Example: "Usage Reports|12|USAGE REPORTS" splits into three
        ' parts, and both "Usage Reports" and "USAGE REPORTS" are accepted by GetReports.
        Return "Audit and Compliance Reports|11|AUDIT AND COMPLIANCE REPORTS;Security Reports|10|SECURITY REPORTS;Policy Reports|15|POLICY REPORTS;Usage Reports|12|USAGE REPORTS;Configuration Reports|9|CONFIGURATION REPORTS;Inventory Reports|16|INVENTORY REPORTS"
    End Function
    ''' <summary>
    ''' Maps a category name to a key by exact match. "Site/Area" and "Site" both give "SITE", and
    ''' any other value, including Nothing, gives "".
    ''' </summary>
    Public Shared Function GetReportCategoryKey(ByVal reportCategory As String) As String
        Select Case reportCategory
            Case "Web Application"
                Return "WEBAPPLICATION"
            Case "Site/Area", "Site"
                Return "SITE"
            Case "List"
                Return "LIST"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Gets the available reports for a report category to show them in the Tree view.
    ''' </summary>
    ''' <returns>Returns all the reports for reportCategory passed.</returns>
    Public Shared Function GetReports(ByVal reportCategory As String) As String
        ' Starts empty, so a category no Case matches, such as "usage reports" in lower case,
        ' returns "".
        Dim reports As String = ""
        ' Each category appears twice, in title case and in upper case, with identical lists, so a
        ' change to one list must be copied to its twin.
        Select Case reportCategory
            Case "Configuration Reports" 'Displays configuration settings related reports like site settings,list general settings etc.
                reports = "Site Collection Workflow Templates;Web Application General Settings;Web Application E-Mail Settings;Data Retrieval Settings;Alternate Access Mappings;Alternate Access Mappings - External Resource;Site Settings;Site Workflows;Site Content Types;Site Columns;List Templates;Site Templates;Web Parts;List General Settings;Managed Paths"
            Case "CONFIGURATION REPORTS"
                reports = "Site Collection Workflow Templates;Web Application General Settings;Web Application E-Mail Settings;Data Retrieval Settings;Alternate Access Mappings;Alternate Access Mappings - External Resource;Site Settings;Site Workflows;Site Content Types;Site Columns;List Templates;Site Templates;Web Parts;List General Settings;Managed Paths"
            Case "Security Reports" 'Displays security related reports like site permissions,site security etc.
                reports = "Site Collection Administrators;Authentication Providers;Site Permission Levels;Site Permissions;Site Group Settings;Site Security;List Permissions;List Folders Security;List Item Security;Effective Permissions of sites;Effective Permissions of lists;Effective Permissions of list items"
            Case "SECURITY REPORTS"
                reports = "Site Collection Administrators;Authentication Providers;Site Permission Levels;Site Permissions;Site Group Settings;Site Security;List Permissions;List Folders Security;List Item Security;Effective Permissions of sites;Effective Permissions of lists;Effective Permissions of list items"
            Case "Audit and Compliance Reports" 'Displays audit related reports like Audit permission level changes,visited Items etc.
                reports = "Audit Item Actions;Web Part Pages Security;Newly Added Items;Last Deleted Items;Last Modified Items;Checked Out Documents (Library only);Web Application User Permissions;Web Application Features;Site Collection Features;Farm Features;Sandboxed Solutions;Audit Page Visits;Audit Deleted Sites;Audit Deleted Lists;Audit Search;Audit Group Member Changes;Audit Permission Changes;Audit Permission Level Changes;Site Features;Audit Visited Items;Audit Copied Items;Audit Renamed Items;Audit Checked-In Items;Audit Checked-Out Items;Audit Restored Items;Audit Profile Changed;Audit Settings Changes;Audit Custom Events;Audit Log Trimming"
            Case "AUDIT AND COMPLIANCE REPORTS"
                reports = "Audit Item Actions;Web Part Pages Security;Newly Added Items;Last Deleted Items;Last Modified Items;Checked Out Documents (Library only);Web Application User Permissions;Web Application Features;Site Collection Features;Farm Features;Sandboxed Solutions;Audit Page Visits;Audit Deleted Sites;Audit Deleted Lists;Audit Search;Audit Group Member Changes;Audit Permission Changes;Audit Permission Level Changes;Site Features;Audit Visited Items;Audit Copied Items;Audit Renamed Items;Audit Checked-In Items;Audit Checked-Out Items;Audit Restored Items;Audit Profile Changed;Audit Settings Changes;Audit Custom Events;Audit Log Trimming"
            Case "Usage Reports" 'Displays usage related reports like content alerts,site visitors etc.
                ' The flag is tested and cleared in one step. A custom-report request gets the
                ' list without the four monthly-usage reports, and the next call gets the full
                ' list again unless the flag is set once more.
                If isCustomReportButtonClicked = True Then
                    isCustomReportButtonClicked = False
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;Version History;List Activity;Managed Metadata Collection;List Item Metadata"
                Else
                    ' The full list is the 28 entries of the custom list followed by the four "-
                    ' Monthly Usage" reports, 32 in all.
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;Version History;List Activity;Managed Metadata Collection;List Item Metadata;List Hits - Monthly Usage;Page Hits - Monthly Usage;Site Hits Summary - Monthly Usage;Site Visitors - Monthly Usage"
                End If
            Case "USAGE REPORTS"
                ' Same flag handling as the title-case branch above, so either spelling consumes
                ' the flag.
                If isCustomReportButtonClicked = True Then
                    isCustomReportButtonClicked = False
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;Version History;List Activity;Managed Metadata Collection;List Item Metadata"
                Else
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;Version History;List Activity;Managed Metadata Collection;List Item Metadata;List Hits - Monthly Usage;Page Hits - Monthly Usage;Site Hits Summary - Monthly Usage;Site Visitors - Monthly Usage"
                End If
            Case "Policy Reports" 'Displays policy related reports like  blocked file types,self service site management etc.
                reports = "Self Service Site Management;Site Collection Quotas and Locks;Blocked File Types;Web Application Use Confirmation and Deletion;Resource Throttling Settings;SharePoint Designer Settings - Web Application Level;SharePoint Designer Settings - Site Collection Level;Regional Settings"
            Case "POLICY REPORTS"
                reports = "Self Service Site Management;Site Collection Quotas and Locks;Blocked File Types;Web Application Use Confirmation and Deletion;Resource Throttling Settings;SharePoint Designer Settings - Web Application Level;SharePoint Designer Settings - Site Collection Level;Regional Settings"
            Case "Inventory Reports" 'Displays inventory reports like Site Inventory,List Inventory etc. 
                reports = "Site Collection Inventory;Site Inventory;List Inventory;List Item Inventory"
            Case "INVENTORY REPORTS"
                reports = "Site Collection Inventory;Site Inventory;List Inventory;List Item Inventory"
        End Select
        ' Entries are joined by ';' with no trailing separator, and the order of each list is kept
        ' as written.
        Return reports
    End Function
    ''' <summary>
    ''' Fetches the MOSS 2007 Reports
    ''' </summary>
    Public Shared Function GetReportsFor2007(ByVal reportCategory As String) As String
        ' Follows the same structure as GetReports but with shorter lists in a different order. It
        ' shares the same flag, so whichever of the two functions runs first after the flag is set
        ' consumes it.
        Dim reports As String = ""
        Select Case reportCategory
            Case "Configuration Reports" 'Displays configuration settings related reports like site settings,list general settings etc.
                reports = "Alternate Access Mappings;Alternate Access Mappings - External Resource;Site Collection Workflow Templates;Web Application General Settings;Web Application E-Mail Settings;Data Retrieval Settings;Site Settings;Site Content Types;Site Columns;List Templates;Web Parts;List General Settings;Site Templates;Managed Paths"
            Case "CONFIGURATION REPORTS"
                reports = "Alternate Access Mappings;Alternate Access Mappings - External Resource;Site Collection Workflow Templates;Web Application General Settings;Web Application E-Mail Settings;Data Retrieval Settings;Site Settings;Site Content Types;Site Columns;List Templates;Web Parts;List General Settings;Site Templates;Managed Paths"
            Case "Security Reports" 'Displays security related reports like site permissions,site security etc.
                ' Holds nine security reports, against twelve in GetReports; the three
                ' effective-permission reports are absent.
                reports = "Site Collection Administrators;Site Permission Levels;Site Permissions;Site Group Settings;Site Security;List Permissions;List Folders Security;List Item Security;Authentication Providers"
            Case "SECURITY REPORTS"
                reports = "Site Collection Administrators;Site Permission Levels;Site Permissions;Site Group Settings;Site Security;List Permissions;List Folders Security;List Item Security;Authentication Providers"
            Case "Audit and Compliance Reports" 'Displays audit related reports like Audit permission level changes,visited Items etc.
                reports = "Web Part Pages Security;Newly Added Items;Last Deleted Items;Last Modified Items;Checked Out Documents (Library only);Web Application User Permissions;Web Application Features;Site Collection Features;Audit Page Visits;Audit Deleted Sites;Audit Deleted Lists;Audit Search;Audit Group Member Changes;Audit Permission Changes;Audit Permission Level Changes;Audit Visited Items;Audit Item Actions;Audit Copied Items;Audit Renamed Items;Audit Checked-In Items;Audit Checked-Out Items;Audit Restored Items;Audit Profile Changed;Audit Custom Events;Audit Settings Changes;Site Features;Farm Features"
            Case "AUDIT AND COMPLIANCE REPORTS"
                reports = "Web Part Pages Security;Newly Added Items;Last Deleted Items;Last Modified Items;Checked Out Documents (Library only);Web Application User Permissions;Web Application Features;Site Collection Features;Audit Page Visits;Audit Deleted Sites;Audit Deleted Lists;Audit Search;Audit Group Member Changes;Audit Permission Changes;Audit Permission Level Changes;Audit Visited Items;Audit Item Actions;Audit Copied Items;Audit Renamed Items;Audit Checked-In Items;Audit Checked-Out Items;Audit Restored Items;Audit Profile Changed;Audit Custom Events;Audit Settings Changes;Site Features;Farm Features"
            Case "Usage Reports" 'Displays usage related reports like content alerts,site visitors etc.
                If isCustomReportButtonClicked = True Then
                    isCustomReportButtonClicked = False
                    ' Holds 26 entries: the GetReports custom list without Managed Metadata
                    ' Collection and List Item Metadata, with List Activity placed before Version
                    ' History.
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;List Activity;Version History"
                Else
                    ' Holds 30 entries. Three monthly reports follow Invited Users - Feature
                    ' Status, and List Hits - Monthly Usage follows List Activity, instead of all
                    ' four monthly reports sitting at the end.
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;Page Hits - Monthly Usage;Site Visitors - Monthly Usage;Site Hits Summary - Monthly Usage;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;List Activity;List Hits - Monthly Usage;Version History"
                End If
            Case "USAGE REPORTS"
                If isCustomReportButtonClicked = True Then
                    isCustomReportButtonClicked = False
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;List Activity;Version History"
                Else
                    reports = "Web Application Summary;Content Alerts;Page Visits;Site Collection Summary;Content Databases;Site Summary;Page Hits;Site Visitors;Site Activity;Site Usage Summary;Site Hits Summary;Web Pages;Web Parts Utilization;Recycle Bin Summary;Invited Users - Feature Status;Page Hits - Monthly Usage;Site Visitors - Monthly Usage;Site Hits Summary - Monthly Usage;List Summary;List Columns;List Views;File Types;List Workflow Settings;List Workflow Status;List Hits;List Visits;List Item Summary;List Activity;List Hits - Monthly Usage;Version History"
                End If
            Case "Policy Reports" 'Displays policy related reports like  blocked file types,self service site management etc.
                ' Holds five policy reports, against eight in GetReports; the throttling and
                ' designer-settings reports are absent.
                reports = "Self Service Site Management;Site Collection Quotas and Locks;Blocked File Types;Web Application Use Confirmation and Deletion;Regional Settings"
            Case "POLICY REPORTS"
                reports = "Self Service Site Management;Site Collection Quotas and Locks;Blocked File Types;Web Application Use Confirmation and Deletion;Regional Settings"
            Case "Inventory Reports"
                ' The inventory list is the same four reports as in GetReports.
                reports = "Site Collection Inventory;Site Inventory;List Inventory;List Item Inventory"
            Case "INVENTORY REPORTS"
                reports = "Site Collection Inventory;Site Inventory;List Inventory;List Item Inventory"
        End Select
        Return reports
    End Function
    ''' <summary>
    ''' Fetches the description for Report Category which is used to 
    ''' show in the report manager
    ''' </summary>
    ''' <param name="reportCategory">Report Category</param>
    ''' <returns>Report Category Description</returns>
    Public Shared Function GetReportCategoryDescription(ByVal reportCategory As String) As String
        ' Matches the same two spellings of each category as GetReports and returns one shared
        ' sentence for both.
        Select Case reportCategory
            Case "Configuration Reports"
                Return "Displays configuration settings related reports like site settings;list general settings etc."
            Case "CONFIGURATION REPORTS"
                Return "Displays configuration settings related reports like site settings;list general settings etc."
            Case "Security Reports"
                Return "Displays security related reports like site permissions, site security etc."
            Case "SECURITY REPORTS"
                Return "Displays security related reports like site permissions, site security etc."
            Case "Audit and Compliance Reports"
                Return "Displays audit related reports like Audit permission level changes, visited Items etc."
            Case "AUDIT AND COMPLIANCE REPORTS"
                Return "Displays audit related reports like Audit permission level changes, visited Items etc."
            Case "Usage Reports"
                Return "Displays usage related reports like content alerts, site visitors etc."
            Case "USAGE REPORTS"
                Return "Displays usage related reports like content alerts, site visitors etc."
            Case "Policy Reports"
                Return "Displays policy related reports like  blocked file types, self service site management etc."
            Case "POLICY REPORTS"
                Return "Displays policy related reports like  blocked file types, self service site management etc."
            Case "Inventory Reports"
                Return "Displays inventory reports like Site Inventory, List Inventory etc. "
            Case "INVENTORY REPORTS"
                Return "Displays inventory reports like Site Inventory, List Inventory etc. "
        End Select
        ' Reached only when no Case matched, so unknown or differently-cased categories get an
        ' empty description.
        Return ""
    End Function

End Class
