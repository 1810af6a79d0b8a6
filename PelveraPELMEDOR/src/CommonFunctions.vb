' Shared helpers for a SharePoint reporting tool. Fixed tables keyed by report name supply default
' and full group-by column lists, day-range options, and IIS or change-log classifications, while
' other functions check URLs, names and task names against SharePoint and the file system. The
' usage path reads IIS W3C log files record by record through the IISLog COM object and keeps
' records by the report root path and the date window from FindStartAndEndDate. It bulk-copies the
' kept records in 1000-row batches into UsageHitsTable plus Common.TaskTableName, and
' WriteUsageDetails later rolls them up per web from the ListOfURL table that
' PopulateWebUrlsIntoDatabase fills. Much of the behaviour depends on shared state in Common, such
' as GReportURL, CollectDataFor, ReportDays, TaskTableName and the usage flags refreshed by
' GetUsageReportSettings. Failures are generally written to ErrorLog and swallowed, so callers
' receive default values.
Imports System.IO
Imports System.Xml.Serialization
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI

''' <summary>
''' CommonFunctions module contains frequently used functions
''' </summary>
''' <remarks></remarks>
Public Module CommonFunctions
    ''' <summary>
    ''' Source name passed to ErrorLog by many methods here; several others pass the literal
    ''' "CommonFunctions" or "CommonFunction" instead, so a log search by source should cover all
    ''' three spellings.
    ''' </summary>
    Private Const MODULE_NAME As String = "CommonFunctions"


    ''' <summary>
    ''' Returns the .NET type name of one column, such as "System.Int32", by running a SELECT over
    ''' the table in the report database and reading the schema of the DataTable that OpenQuery
    ''' fills. The result is an empty string when the connection does not open or the table has no
    ''' columns. A fieldName that is not a column makes Columns.Item return Nothing, so the ToString
    ''' call throws; that error is logged and the empty string is returned.
    ''' </summary>
    Public Function GetDataType(ByVal tableName As String, ByVal fieldName As String) As String
        Dim table As DataTable
        Dim connection As SqlClient.SqlConnection = Nothing
        Dim query As String
        Dim fieldDataType As String = ""
        connection = Nothing
        table = Nothing
        Try
            ' The connection targets the report database path held in Common.Application, not
            ' Common.AppDatabaseName, which the usage code further down uses.
            connection = OpenConnection(Common.Application._reportDatabasePath, False, "", "")
            If Not connection Is Nothing AndAlso connection.State = ConnectionState.Open Then
                ' Closing brackets inside the name are doubled so the whole name stays one
                ' bracketed identifier: a table named Hits]Old becomes [Hits]]Old].
                query = "SELECT * FROM [" & tableName.Replace("]", "]]") & "]"
                table = OpenQuery(query, connection, "", False)
                If table.Columns.Count > 0 Then
                    ' Only the schema of the filled table is used; the rows it holds are discarded
                    ' when the method ends.
                    fieldDataType = table.Columns.Item(fieldName).DataType.ToString
                End If
            End If
        Catch ex As Exception
            ' Inside a Catch block the VB Err object mirrors the caught exception, so the number
            ' and description logged here describe ex.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetDataType()", CStr(Err.Number) & vbTab & Err.Description)
        Finally
            If Not table Is Nothing Then
                table = Nothing
            End If
            ' The connection is closed in Finally so a failed query does not leave it open; the
            ' table reference is only dropped, not disposed.
            If Not connection Is Nothing Then
                connection.Close()
                connection = Nothing
            End If
        End Try
        Return fieldDataType
    End Function

    ''' <summary>
    ''' Maps a report name to the one column used as its default grouping. Most listed names map to
    ''' "Web URL"; the farm and site collection level reports use "Web Application" or "Feature
    ''' Folder Name". Whether a case returns at once or assigns fieldName makes no difference to the
    ''' result, since fieldName is returned at the end. Names with no case fall to Case Else and
    ''' give an empty string.
    ''' </summary>
    Public Function GetReportDefaultGroupByField(ByVal reportName As String) As String
        Dim fieldName As String = ""
        Select Case reportName
            Case "Page Visits"
                Return "Web Application"
            Case "Site Collection Summary"
                Return "Web Application"
            Case "Farm Features"
                fieldName = "Feature Folder Name"
            Case "Site Collection Features"
                Return "Web Application"
            Case "Site Permission Levels"
                fieldName = "Web URL"
            Case "Last Deleted Items"
                fieldName = "Web URL"
            Case "Site User Logon"
                fieldName = "Web URL"
            Case "Content Alerts"
                fieldName = "Web URL"
            Case "Site Users"
                fieldName = "Web URL"
            Case "Site Permissions"
                fieldName = "Web URL"
            Case "Web Pages"
                fieldName = "Web URL"
            Case "Site Visitors"
                fieldName = "Web URL"
            Case "List Templates"
                fieldName = "Web URL"
            Case "Site Templates"
                fieldName = "Web URL"
            Case "Site Summary"
                fieldName = "Web URL"
            Case "Site Group Settings"
                fieldName = "Web URL"
            Case "Site Users"
                fieldName = "Web URL"
            Case "Site Permissions"
                fieldName = "Web URL"
            Case "Web Pages"
                fieldName = "Web URL"
            Case "Site Visitors"
                fieldName = "Web URL"
            Case "List Templates"
                fieldName = "Web URL"
            Case "Site Templates"
                fieldName = "Web URL"
            Case "Site Summary"
                fieldName = "Web URL"
            Case "Audit Page Visits"
                fieldName = "Web URL"
            Case "Audit Deleted Sites"
                fieldName = "Web URL"
            Case "Audit Deleted Lists"
                fieldName = "Web URL"
            Case "Audit Search"
                fieldName = "Web URL"
            Case "Audit Group Member Changes"
                fieldName = "Web URL"
            Case "Invited Users - Feature Status"
                fieldName = "Web URL"
            Case "Audit Permission Level Changes"
                fieldName = "Web URL"
            Case "Audit Settings Changes"
                fieldName = "Web URL"
            Case "Audit Log Trimming"
                fieldName = "Web URL"
            Case "Recycle Bin Summary" : Return "Web URL"
            Case "Audit Permission Changes"
                ' Unlike the other audit reports this one groups by "Occurred"; its column list in
                ' GetReportGroupByFields also has no "Web URL" and begins with "Groups/Users" and
                ' "Audit URL".
                fieldName = "Occurred"
            Case "List Summary"
                fieldName = "Web URL"
            Case "List General Settings"
                fieldName = "Web URL"
            Case "Site Collection Workflow Templates"
                fieldName = "Web URL"
            Case "Newly Added Items"
                fieldName = "Web URL"
            Case "Last Modified Items"
                fieldName = "Web URL"
            Case "List Columns"
                fieldName = "Web URL"
            Case "List Views"
                fieldName = "Web URL"
            Case "File Types"
                fieldName = "Web URL"
            Case "List Permissions"
                fieldName = "Web URL"
            Case "List Hits"
                fieldName = "Web URL"
            Case "List Item Summary"
                fieldName = "Web URL"
            Case "List Item Security"
                fieldName = "Web URL"
            Case "List Folders Security"
                fieldName = "Web URL"
            Case "Checked Out Documents (Library only)"
                fieldName = "Web URL"
            Case "Audit Visited Items"
                fieldName = "Web URL"
            Case "Audit Item Actions"
                fieldName = "Web URL"
            Case "Audit Created Items"
                fieldName = "Web URL"
            Case "Audit Checked-In Items"
                fieldName = "Web URL"
            Case "Audit Checked-Out Items"
                fieldName = "Web URL"
            Case "Audit Deleted Items"
                fieldName = "Web URL"
            Case "Audit Restored Items"
                fieldName = "Web URL"
            Case "Audit Visited Items"
                fieldName = "Web URL"
            Case "Audit Updated Items"
                fieldName = "Web URL"
            Case "Audit Created Items"
                fieldName = "Web URL"
            Case "Audit Checked-In Items"
                fieldName = "Web URL"
            Case "Audit Checked-Out Items"
                fieldName = "Web URL"
            Case "Audit Deleted Items"
                fieldName = "Web URL"
            Case "Audit Restored Items"
                fieldName = "Web URL"
            Case "Audit Profile Changed"
                fieldName = "Web URL"
            Case "Audit Copied Items"
                fieldName = "Web URL"
            Case "Audit Renamed Items"
                fieldName = "Web URL"
            Case "Audit Item Actions"
                fieldName = "Web URL"
            Case "Audit Custom Events"
                fieldName = "Web URL"
            Case "Audit Group Created"
                fieldName = "Web URL"
            Case "Audit Group Deleted"
                fieldName = "Web URL"
            Case "Audit Group Member Changes"
                fieldName = "Web URL"
            Case "Audit Permission Inheritance Changed"
                fieldName = "Web URL"
            Case "Audit Permission Level Changes"
                fieldName = "Web URL"
            Case "Audit Permissions Changed"
                fieldName = "Web URL"
            Case "List Visits"
                fieldName = "Web URL"
            Case "Version History"
                ' Version History has no "Web URL" column in either group-by list; both of its
                ' lists start with "Item URL", which is the default used here.
                fieldName = "Item URL"
            Case "List Activity"
                fieldName = "Web URL"
            Case "Site Activity"
                fieldName = "Web URL"
            Case "List Transaction"
                fieldName = "Web URL"
            Case "Site Usage Summary"
                fieldName = "Web URL"
            Case "Site Security"
                fieldName = "Web URL"
            Case "List Workflow Settings"
                fieldName = "Web URL"
            Case "List Workflow Status"
                fieldName = "Web URL"
            Case "List Workflow Status - Completed"
                fieldName = "Web URL"
            Case "List Workflow Status - In Progress"
                fieldName = "Web URL"
            Case "List Workflow Status - Not Started"
                fieldName = "Web URL"
            Case "List Workflow Status - Failed"
                fieldName = "Web URL"
            Case "List Workflow Status - Error Occurred"
                fieldName = "Web URL"
            Case "List Workflow Status - Canceled"
                fieldName = "Web URL"
            Case "Site Content Types"
                Return "Web URL"
            Case "Site Columns"
                Return "Web URL"
            Case "Site Workflows"
                fieldName = "Web URL"
            Case Else
                fieldName = ""
        End Select
        Return fieldName
    End Function

    ''' <summary>
    ''' Reports True for report names that offer a last-N-days range. Listed names other than "Site
    ''' Usage Summary", "Page Hits", "Site Visitors" and "Site Hits Summary" return a fixed True.
    ''' For those four the answer is the IIS-log setting, so each such call rereads
    ''' CustomSettings.xml through GetUsageReportSettings and overwrites
    ''' Common.IISLogBasedUsageReport and Common.SystemActivityForUsageReport as a side effect.
    ''' reportName is ByRef but is not changed.
    ''' </summary>
    Public Function DoesReportHaveNDaysOption(ByRef reportName As String) As Boolean
        Dim retValue As Boolean
        retValue = False
        Select Case reportName

            Case "Site User Logon"
                retValue = True
            Case "Audit Page Visits"
                retValue = True
            Case "Audit Deleted Sites"
                retValue = True
            Case "Audit Deleted Lists"
                retValue = True
            Case "Audit Search"
                retValue = True
            Case "Audit Group Member Changes"
                retValue = True
            Case "List Activity"
                retValue = True
            Case "Site Activity"
                retValue = True
            Case "Audit Permission Level Changes"
                retValue = True
            Case "Audit Permission Changes"
                retValue = True
            Case "Audit Settings Changes"
                retValue = True
            Case "Audit Log Trimming"
                retValue = True
            Case "Audit Group Created"
                retValue = True
            Case "Audit Group Deleted"
                retValue = True
            Case "Audit Group Member Changes"
                retValue = True
            Case "Audit Permission Inheritance Changed"
                retValue = True
            Case "Audit Permission Level Changes"
                retValue = True
            Case "Audit Permissions Changed"
                retValue = True
            Case "Last Deleted Items"
                retValue = True
            Case "Newly Added Items"
                retValue = True
            Case "Last Modified Items"
                retValue = True
            Case "Checked Out Documents (Library only)"
                retValue = True
            Case "List Hits"
                retValue = True
            Case "List Visits"
                retValue = True
            Case "Audit Visited Items"
                retValue = True
            Case "Audit Item Actions"
                retValue = True
            Case "Audit Created Items"
                retValue = True
            Case "Audit Copied Items"
                retValue = True
            Case "Audit Renamed Items"
                retValue = True
            Case "Audit Checked-In Items"
                retValue = True
            Case "Audit Checked-Out Items"
                retValue = True
            Case "Audit Deleted Items"
                retValue = True
            Case "Audit Restored Items"
                retValue = True
            Case "Audit Profile Changed"
                retValue = True
            Case "List Activity"
                retValue = True
            Case "List Transaction"
                retValue = True
            Case "Audit Item Actions"
                retValue = True
            Case "Audit Custom Events"
                retValue = True
            Case "Page Visits"
                retValue = True
            Case "List Hits - Monthly Usage"
                retValue = True
            Case "Page Hits - Monthly Usage"
                retValue = True
            Case "Site Visitors - Monthly Usage"
                retValue = True
            Case "Site Hits Summary - Monthly Usage"
                retValue = True
            Case "Site Usage Summary"
                ' Both shared flags are refreshed here even though only the IIS flag decides the
                ' result; code that reads Common.SystemActivityForUsageReport afterwards sees the
                ' value loaded by this call.
                GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
                If (Common.IISLogBasedUsageReport) Then
                    retValue = True
                Else
                    retValue = False
                End If
            Case "Page Hits"
                GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
                If (Common.IISLogBasedUsageReport) Then
                    retValue = True
                Else
                    retValue = False
                End If
            Case "Site Visitors"
                GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
                If (Common.IISLogBasedUsageReport) Then
                    retValue = True
                Else
                    retValue = False
                End If
            Case "Site Hits Summary"
                GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
                If (Common.IISLogBasedUsageReport) Then
                    retValue = True
                Else
                    retValue = False
                End If
            Case Else
                retValue = False
        End Select
        Return retValue
    End Function

    ''' <summary>
    ''' True for the six item and activity report names listed; any other name, including an empty
    ''' one, gives False.
    ''' </summary>
    Public Function IsChangeLogBasedReport(reportName As String) As Boolean
        Dim retValue As Boolean = False
        Select Case reportName
            Case "Last Deleted Items"
                retValue = True
            Case "Newly Added Items"
                retValue = True
            Case "Last Modified Items"
                retValue = True
            Case "List Activity"
                retValue = True
            Case "Site Activity"
                retValue = True
            Case "List Transaction"
                retValue = True
            Case Else
                retValue = False
        End Select
        Return retValue
    End Function

    ''' <summary>
    ''' Returns the ordered, pipe-delimited column list for a report; for example "Site Users" gives
    ''' "Web URL|Login Name". isPRTask changes only the "List Visits" entry. Several names share
    ''' identical lists, and the early Return cases give the same value as assigning fieldName.
    ''' Unlisted names, such as "Page Hits", return an empty string.
    ''' </summary>
    Public Function GetReportGroupByFields(ByVal reportName As String, Optional ByVal isPRTask As Boolean = False) As String
        Dim fieldName As String = ""
        Select Case reportName
            Case "Content Alerts"
                ' Content Alerts groups by six columns here; GetReportGroupByFieldsFor2007 stops
                ' after "Owner".
                fieldName = "Web URL" & "|" & "List URL" & "|" & "List Name" & "|" & "Owner" & "|" & "Alert Filter" & "|" & "Alert Frequency"
            Case "Page Visits"
                ' Page Visits leads with "Web Application" instead of "Web URL", in line with its
                ' default grouping in GetReportDefaultGroupByField.
                fieldName = "Web Application" & "|" & "Page URL" & "|" & "User" & "|" & "Visited Date"
            Case "Site Collection Summary"
                fieldName = "Web Application" & "|" & "Primary Owner Name" & "|" & "Secondary Owner Name"
            Case "Site Users"
                fieldName = "Web URL" & "|" & "Login Name"
            Case "Site Permissions"
                fieldName = "Web URL" & "|" & "Groups/Users" & "|" & "Permission Levels" & "|" & "Members"
            Case "Invited Users - Feature Status"
                fieldName = "Web URL" & "|" & "Account Display Name" & "|" & "Account Name" & "|" & "Account Type" & "|" & "Permission Levels"
            Case "Web Pages"
                fieldName = "Web URL" & "|" & "Web Page Title" & "|" & "Web Part Title"
            Case "Site Visitors"
                fieldName = "Web URL" & "|" & "User"
            Case "List Templates"
                fieldName = "Web URL" & "|" & "List Template"
            Case "Site Templates"
                fieldName = "Web URL" & "|" & "Category"
            Case "Site Summary"
                fieldName = "Web URL" & "|" & "Author"
            Case "Site Group Settings"
                fieldName = "Web URL" & "|" & "Group Name" & "|" & "Permission Levels"
            Case "Audit Page Visits"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Deleted Sites"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Deleted Lists"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Search"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Created"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Deleted"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Member Changes"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Member Added"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Member Deleted"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permissions Changed"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Inheritance Changed"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Level Added"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Level Modified"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Level Deleted"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Level Changes"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Settings Changes"
                ' The old and new settings are grouping columns for this report, placed ahead of
                ' the usual Occurred and Performed By pair.
                fieldName = "Web URL" & "|" & "Old Settings" & "|" & "New Settings" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Log Trimming"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Custom Events"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Visited Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Updated Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Created Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Checked-In Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Checked-Out Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Restored Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Item Actions"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Action" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Custom Events"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "List Workflow Status - Completed"
                ' The six workflow-status variants share one eight-column list; the plain "List
                ' Workflow Status" entry further down inserts "Workflow Status" as its third
                ' column.
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - In Progress"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Not Started"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Failed"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Error Occurred"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Canceled"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "Audit Deleted Items"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Copied Items"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Profile Changed"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Renamed Items"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Changes"
                fieldName = "Groups/Users" & "|" & "Audit URL" & "|" & "Occurred" & "|" & "Changes in Permission" & "|" & "Performed By"
            Case "List Summary"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List General Settings"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List Columns"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List Views"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "File Types"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List Permissions"
                ' List Permissions extends the Web URL, Base Template, List Name prefix shared by
                ' the list reports above with the permission and group membership columns.
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Groups/Users" & "|" & "Permission Levels" & "|" & "Group Members"
            Case "List Hits"
                ' "Last Accessed Date" is the one name GetDataTypeOfSTSReportField types as
                ' DateTime, and CalculateColumnSum leaves it out of its sums.
                fieldName = "Web URL" & "|" & "Last Accessed Date"
            Case "List Visits"
                ' When isPRTask is True the list gains a leading "Web URL", giving five columns
                ' instead of four.
                If (isPRTask) Then
                    fieldName = "Web URL" & "|" & "Item URL" & "|" & "Item Name" & "|" & "Visited By" & "|" & "Visited Date"
                Else
                    fieldName = "Item URL" & "|" & "Item Name" & "|" & "Visited By" & "|" & "Visited Date"
                End If
            Case "List Item Summary"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Item Name" & "|" & "Created By" & "|" & "Created Date" & "|" & "Modified By" & "|" & "Modified Date"
            Case "List Item Security"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Groups/Users"
            Case "List Folders Security"
                fieldName = "Web URL" & "|" & "Folder URL" & "|" & "Groups/Users"
            Case "Newly Added Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Created By - User Name" & "|" & "Created By - Display Name" & "|" & "Created Date"
            Case "Last Modified Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Modified By - User Name" & "|" & "Modified By - Display Name" & "|" & "Modified Date"
            Case "Last Deleted Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Deleted By - User Name" & "|" & "Deleted By - Display Name" & "|" & "Deleted Date"
            Case "Checked Out Documents (Library only)"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Created By" & "|" & "Created Date" & "|" & "Checked Out By" & "|" & "Checked Out Date"
            Case "Version History"
                fieldName = "Item URL" & "|" & "Created By" & "|" & "Created Date" & "|" & "Modified By" & "|" & "Modified Date"
            Case "Audit Visited Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Updated Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Created Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Checked-In Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Checked-Out Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Deleted Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Restored Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Item Actions"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Copied Items"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Renamed Items"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Profile Changed"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Settings Changes"
                fieldName = "Web URL" & "|" & "Old Settings" & "|" & "New Settings" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Log Trimming"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Custom Events"
                fieldName = "Web URL" & "|" & "Item Type" & "|" & "Item Name" & "|" & "Occurred" & "|" & "Performed By"
            Case "Site Features"
                fieldName = "Web URL" & "|" & "Feature Name" & "|" & "Feature Folder Name"
            Case "Web Application Features"
                fieldName = "Web Application" & "|" & "Feature Name" & "|" & "Feature Folder Name"
            Case "Site Collection Features"
                fieldName = "Web Application" & "|" & "Feature Name" & "|" & "Feature Folder Name"
            Case "Farm Features"
                fieldName = "Feature Name" & "|" & "Feature Folder Name"
            Case "Site User Logon"
                Return "Web URL" & "|" & "User Name" & "|" & "Logon Date" & "|" & "Front-end Web Server" & "|" & "Client IP"
            Case "List Activity"
                Return "Web URL" & "|" & "List Name" & "|" & "First Activity Date" & "|" & "Last Activity Date"
            Case "Site Activity"
                Return "Web URL" & "|" & "First Activity Date" & "|" & "Last Activity Date"
            Case "Site Usage Summary"
                Return "Web URL" & "|" & "Number of sub-webs" & "|" & "Number of lists" & "|" & "Number of list items" & "|" & "Storage (MB)" & "|" & "Total Hits" & "|" & "Number of visited users"
            Case "List Transaction"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Item Name" & "|" & "Transaction" & "|" & "Transaction Date" & "|" & "Performed By - User Name" & "|" & "Performed By - Display Name"
            Case "Site Permission Levels"
                fieldName = "Web URL" & "|" & "Permission Level"
            Case "Site Security"
                fieldName = "Web URL" & "|" & "Allow Anonymous Access" & "|" & "Authentication Mode"
            Case "List Workflow Status"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Workflow Status" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Settings"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Workflow Template" & "|" & "Workflow Name"
            Case "Site Content Types"
                Return "Web URL" & "|" & "Content Type" & "|" & "Group" & "|" & "Column References"
            Case "Site Columns"
                Return "Web URL" & "|" & "Column Name" & "|" & "Type Display Name" & "|" & "Group" & "|" & "Required" & "|" & "Enforce Unique Values" & "|" & "Push Changes To Lists" & "|" & "ReadOnly Field" & "|" & "Used In Web Content Types"
            Case "Site Workflows"
                fieldName = "Web URL" & "|" & "Workflow Name" & "|" & "Workflow Status" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            ' Recycle Bin Summary groups by web only here, while GetReportGroupByFieldsFor2007
            ' adds the last deletion date and the user who deleted.
            Case "Recycle Bin Summary" : Return "Web URL" & "|" & "Web Title"
            Case "Managed Metadata Collection"
                fieldName = "Web Application"
            ' Written as one literal with the pipes inline; the value has the same shape as the
            ' concatenated lists elsewhere.
            Case "List Item Metadata" : Return "Web URL|Web Title|List URL|List Name|Item URL|Item Name"
            ' One Case with two labels: the site and list variants share this four-column list,
            ' and the list-item variant adds "List Name".
            Case "Effective Permissions of sites", "Effective Permissions of lists"
                fieldName = "User/Group" & "|" & "Web Title" & "|" & "Permission inherited from" & "|" & "Permission levels"
            Case "Effective Permissions of list items"
                fieldName = "User/Group" & "|" & "Web Title" & "|" & "List Name" & "|" & "Permission inherited from" & "|" & "Permission levels"
            Case Else
                fieldName = ""
        End Select
        Return fieldName
    End Function

    ''' <summary>
    ''' Counterpart of GetReportGroupByFields with its own table, whose entries differ in places.
    ''' "Content Alerts" stops at "Owner", "List Hits" uses "Last Accessed Day", "Site Columns"
    ''' omits "Enforce Unique Values", "List Workflow Status" omits "Workflow Status", and "Audit
    ''' Custom Events" groups by "Item URL". Names such as "List Item Metadata", "Site Workflows",
    ''' "Audit Updated Items" or "Audit Created Items" are not listed here and return an empty
    ''' string. isPRTask again affects only "List Visits".
    ''' </summary>
    Public Function GetReportGroupByFieldsFor2007(ByVal reportName As String, Optional ByVal isPRTask As Boolean = False) As String
        Dim fieldName As String = ""
        Select Case reportName
            Case "Content Alerts"
                fieldName = "Web URL" & "|" & "List URL" & "|" & "List Name" & "|" & "Owner"
            Case "Site Usage Summary"
                Return "Web URL" & "|" & "Number of sub-webs" & "|" & "Number of lists" & "|" & "Number of list items" & "|" & "Storage (MB)" & "|" & "Total Hits" & "|" & "Number of visited users"
            Case "Farm Features"
                fieldName = "Feature Name" & "|" & "Feature Folder Name"
            Case "Audit Settings Changes"
                fieldName = "Web URL" & "|" & "Old Settings" & "|" & "New Settings" & "|" & "Occurred" & "|" & "Performed By"
            Case "Site Templates"
                fieldName = "Web URL" & "|" & "Category"
            Case "Page Visits"
                fieldName = "Web Application" & "|" & "Page URL" & "|" & "User" & "|" & "Visited Date"
            Case "Site Collection Summary"
                fieldName = "Web Application" & "|" & "Primary Owner Name" & "|" & "Secondary Owner Name"
            Case "Site Users"
                fieldName = "Web URL" & "|" & "Login Name"
            Case "Site Permissions"
                fieldName = "Web URL" & "|" & "Groups/Users" & "|" & "Permission Levels" & "|" & "Members"
            Case "Invited Users - Feature Status"
                fieldName = "Web URL" & "|" & "Account Display Name" & "|" & "Account Name" & "|" & "Account Type" & "|" & "Permission Levels"
            Case "Web Pages"
                fieldName = "Web URL" & "|" & "Web Page Title" & "|" & "Web Part Title"
            Case "Site Visitors"
                fieldName = "Web URL" & "|" & "User"
            Case "List Templates"
                fieldName = "Web URL" & "|" & "List Template"
            Case "Site Summary"
                fieldName = "Web URL" & "|" & "Author"
            Case "Site Group Settings"
                fieldName = "Web URL" & "|" & "Group Name" & "|" & "Permission Levels"
            Case "Audit Page Visits"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Deleted Sites"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Deleted Lists"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Search"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Created"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Deleted"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Group Member Changes"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permissions Changed"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Inheritance Changed"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Level Changes"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Permission Changes"
                fieldName = "Groups/Users" & "|" & "Audit URL" & "|" & "Occurred" & "|" & "Changes in Permission" & "|" & "Performed By"
            Case "List Summary"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List General Settings"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List Columns"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List Views"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "File Types"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name"
            Case "List Permissions"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Groups/Users" & "|" & "Permission Levels" & "|" & "Group Members"
            Case "List Hits"
                ' The second column here is "Last Accessed Day", where GetReportGroupByFields uses
                ' "Last Accessed Date".
                fieldName = "Web URL" & "|" & "Last Accessed Day"
            Case "List Visits"
                If (isPRTask) Then
                    fieldName = "Web URL" & "|" & "Item URL" & "|" & "Item Name" & "|" & "Visited By" & "|" & "Visited Date"
                Else
                    fieldName = "Item URL" & "|" & "Item Name" & "|" & "Visited By" & "|" & "Visited Date"
                End If
            Case "List Item Summary"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Item Name" & "|" & "Created By" & "|" & "Created Date" & "|" & "Modified By" & "|" & "Modified Date"
            Case "List Item Security"
                fieldName = "Web URL" & "|" & "Base Template" & "|" & "List Name" & "|" & "Groups/Users"
            Case "List Folders Security"
                fieldName = "Web URL" & "|" & "Folder URL" & "|" & "Groups/Users"
            Case "Site Columns"
                Return "Web URL" & "|" & "Column Name" & "|" & "Type Display Name" & "|" & "Group" & "|" & "Required" & "|" & "Push Changes To Lists" & "|" & "ReadOnly Field" & "|" & "Used In Web Content Types"
            Case "Recycle Bin Summary"
                fieldName = "Web URL" & "|" & "Last Item Deleted Date" & "|" & "Last Item Deleted By"
            Case "Site Content Types"
                Return "Web URL" & "|" & "Content Type" & "|" & "Group" & "|" & "Column References"
            Case "Newly Added Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Created By - User Name" & "|" & "Created By - Display Name" & "|" & "Created Date"
            Case "Last Modified Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Modified By - User Name" & "|" & "Modified By - Display Name" & "|" & "Modified Date"
            Case "Last Deleted Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Deleted By - User Name" & "|" & "Deleted By - Display Name" & "|" & "Deleted Date"
            Case "Checked Out Documents (Library only)"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Created By" & "|" & "Created Date" & "|" & "Checked Out By" & "|" & "Checked Out Date"
            Case "Version History"
                fieldName = "Item URL" & "|" & "Created By" & "|" & "Created Date" & "|" & "Modified By" & "|" & "Modified Date"
            Case "Audit Visited Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Checked-In Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Checked-Out Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Deleted Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Restored Items"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Item Actions"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Custom Events"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Copied Items"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Renamed Items"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Audit Profile Changed"
                fieldName = "Web URL" & "|" & "Occurred" & "|" & "Performed By"
            Case "Site Features"
                fieldName = "Web URL" & "|" & "Feature Name" & "|" & "Feature Folder Name"
            Case "Web Application Features"
                fieldName = "Web Application" & "|" & "Feature Name" & "|" & "Feature Folder Name"
            Case "Site Collection Features"
                fieldName = "Web Application" & "|" & "Feature Name" & "|" & "Feature Folder Name"
            Case "Site User Logon"
                Return "Web URL" & "|" & "User Name" & "|" & "Logon Date" & "|" & "Front-end Web Server" & "|" & "Client IP"
            Case "List Activity"
                Return "Web URL" & "|" & "List Name" & "|" & "First Activity Date" & "|" & "Last Activity Date"
            Case "Site Activity"
                Return "Web URL" & "|" & "First Activity Date" & "|" & "Last Activity Date"
            Case "List Transaction"
                fieldName = "Web URL" & "|" & "Item URL" & "|" & "Item Name" & "|" & "Transaction" & "|" & "Transaction Date" & "|" & "Performed By - User Name" & "|" & "Performed By - Display Name"
            Case "Site Permission Levels"
                fieldName = "Web URL" & "|" & "Permission Level"
            Case "Site Security"
                fieldName = "Web URL" & "|" & "Allow Anonymous Access" & "|" & "Authentication Mode"
            Case "List Workflow Status"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Completed"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - In Progress"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Not Started"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Failed"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Error Occurred"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Status - Canceled"
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Item URL" & "|" & "Workflow Name" & "|" & "Initiator" & "|" & "Started On" & "|" & "Last Run" & "|" & "Due Date"
            Case "List Workflow Settings"
                ' Three columns here, against five in GetReportGroupByFields, which adds "Base
                ' Template" and "Workflow Template".
                fieldName = "Web URL" & "|" & "List Name" & "|" & "Workflow Name"
            ' Only the sites variant is listed; "Effective Permissions of lists" and "Effective
            ' Permissions of list items" fall to Case Else and give an empty string.
            Case "Effective Permissions of sites"
                fieldName = "Web URL" & "|" & "Web Title" & "|" & "User/Group" & "|" & "Account Type"
            Case Else
                fieldName = ""
        End Select
        Return fieldName
    End Function

    ''' <summary>
    ''' IsEnhancedSTSUsageReport is a Boolean function which specifies whether the string value
    ''' passed as argument is a name of a monthly usage report
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsEnhancedSTSUsageReport( _
        Optional ByVal reportName As String = "" _
        ) As Boolean
        Dim retVal As Boolean = False
        Try
            ' An empty or Nothing argument, including the default "", is replaced by GReportName,
            ' so a call with no argument tests that shared report name.
            If String.IsNullOrEmpty(reportName) Then
                reportName = GReportName
            End If
            ' The four monthly usage names are the only ones answered True;
            ' GetFieldsForSTSUsageReport, GetReportMaximumWeeks and GetReportMaximumMonths act on
            ' the same four names.
            Select Case reportName
                Case "Page Hits - Monthly Usage"
                    retVal = True
                Case "Site Visitors - Monthly Usage"
                    retVal = True
                Case "Site Hits Summary - Monthly Usage"
                    retVal = True
                Case "List Hits - Monthly Usage"
                    retVal = True

            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsEnhancedSTSUsageReport()", ex.Message)
        End Try
        Return retVal
    End Function


    ''' <summary>
    ''' Returns the pipe-delimited column list of a monthly usage report, falling back to
    ''' Common.GReportName for an empty name. Each of the four lists starts "Web URL|Web Title" and
    ''' ends "Total Hits"; for example "Site Visitors - Monthly Usage" gives "Web URL|Web
    ''' Title|User|Total Hits". An unlisted name yields an empty string, while an exception yields
    ''' the shorter "Web URL|Total Hits".
    ''' </summary>
    Public Function GetFieldsForSTSUsageReport(ByVal reportName As String) As String
        Dim retVal As String = ""
        Try
            If String.IsNullOrEmpty(reportName) Then
                reportName = Common.GReportName
            End If
            Select Case reportName
                Case "Page Hits - Monthly Usage"
                    retVal = "Web URL" & "|" & "Web Title" & "|" & "Page URL" & "|" & "Total Hits"
                Case "Site Visitors - Monthly Usage"
                    retVal = "Web URL" & "|" & "Web Title" & "|" & "User" & "|" & "Total Hits"
                Case "Site Hits Summary - Monthly Usage"
                    retVal = "Web URL" & "|" & "Web Title" & "|" & "Total Hits"
                Case "List Hits - Monthly Usage"
                    retVal = "Web URL" & "|" & "Web Title" & "|" & "List URL" & "|" & "List Name" & "|" & "Total Hits"
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsEnhancedSTSUsageReport()", ex.Message)
            retVal = "Web URL" & "|" & "Total Hits"
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Classifies a monthly usage column by name: the seven text names listed become
    ''' "System.String", "Last Accessed Date" becomes "System.DateTime", and any other name, such as
    ''' "Total Hits" or a month column like "March 2021", becomes "System.Int32". A text column
    ''' missing from this list is therefore also reported as Int32.
    ''' </summary>
    Public Function GetDataTypeOfSTSReportField(ByVal fieldName As String) As String
        Dim DataType As String = ""
        Try
            If fieldName = "Web URL" Or fieldName = "Web Title" Or fieldName = "Page URL" Or fieldName = "User" Or fieldName = "UserName" Or fieldName = "List Name" Or fieldName = "List URL" Then
                DataType = "System.String"
            ElseIf fieldName = "Last Accessed Date" Then
                DataType = "System.DateTime"
            Else
                DataType = "System.Int32"
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetDataTypeOfSTSReportField()", ex.Message)
        End Try

        Return DataType
    End Function

    ''' <summary>
    ''' GetFormattedTime is a String function which converts 
    ''' ShortTimeFormat to "HH:mm"
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFormattedTime(ByVal time As String) As String
        ' Parses time first with the current culture's general rules and then with the culture's
        ' long ("T") and short ("t") time patterns. On success the result is the 24-hour hour and
        ' minute; for example "2:05 PM" becomes "14:05". If neither parse succeeds the failure is
        ' logged and tempTime keeps its default DateTime value, whose time part is midnight, so
        ' "00:00" is returned.
        Dim tempTime As DateTime
        Try
            If DateTime.TryParse(time, tempTime) = False Then
                If _
                 DateTime.TryParseExact( _
                 time, New String() {"T", "t"}, System.Globalization.DateTimeFormatInfo.CurrentInfo, Globalization.DateTimeStyles.AdjustToUniversal, tempTime _
                 ) = False Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunction", "GetFormattedTime", "Unable to convert to string parameter containing ShortTimeFormat to format 'HH:mm'")
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunction", "GetFormattedTime", ex.Message)
        End Try
        Return Format(tempTime, "HH:mm")
    End Function

    ''' <summary>
    ''' This Function returns User Name either in LDAP format or NT format based
    ''' on the value of userNameFormat which is determined by
    ''' bUserInfoMgr, bOwsUserInfo
    ''' </summary>
    ''' <param name="userNameFormat"></param>
    ''' <param name="userNameinNTFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetUserNameinADORNTFormat(ByVal userNameFormat As Integer, _
                              ByVal userNameinNTFormat As String) As String
        ' Errors jump to ErrorHandler, which logs and resumes at the statement after the failing
        ' one, so a malformed name does not abort the call. If indexing the split array fails in
        ' the NT branch, strUserName keeps the input copied at the start of that branch.
        On Error GoTo ErrorHandler
        ' Variable Declaration
        Dim strUserName As String = ""
        Dim arrstrDisplayName As Object
        ' An empty input exits before anything is assigned to the function name, so the caller
        ' receives Nothing rather than an empty string.
        If userNameinNTFormat = "" Then
            Exit Function
        End If
        ' userNameFormat selects the conversion: Common.ADUserNameFormat builds a string beginning
        ' "cn=" from a backslash-separated name, and Common.NTUserNameFormat strips markers and
        ' swaps comma-separated parts. Any other value leaves strUserName at its initial empty
        ' string, which is returned.
        If userNameFormat = Common.ADUserNameFormat Then
            strUserName = userNameinNTFormat
            If userNameinNTFormat.IndexOf("\") = Common.UserNameFirstChar Then
                arrstrDisplayName = userNameinNTFormat.Split("\")

                If arrstrDisplayName.length > 1 Then
                    strUserName = "cn=" & arrstrDisplayName(1) & _
                                    Common.Cn & arrstrDisplayName(0) & _
                                    Common.Com
                End If
            Else
                ' Without a backslash at that position, Common.Cn is appended when it is found at
                ' position Common.UserNameFirstChar; otherwise the name passes through unchanged.
                If userNameinNTFormat.IndexOf(Common.Cn) = Common.UserNameFirstChar Then
                    strUserName = userNameinNTFormat & Common.Cn
                Else
                    strUserName = userNameinNTFormat
                End If
            End If
        ElseIf userNameFormat = Common.NTUserNameFormat Then
            strUserName = userNameinNTFormat
            ' The Common.Cn, Common.Ou and Common.Dc markers are removed by plain Replace and the
            ' text is split on commas; part 1, then Common.NT, then part 0 form the result, so a
            ' stripped "user1,corp" becomes "corp" followed by Common.NT and "user1".
            If userNameinNTFormat.IndexOf(Common.Cn) <> Common.UserNameFirstChar Then
                userNameinNTFormat = userNameinNTFormat.Replace(Common.Cn, "")
                userNameinNTFormat = userNameinNTFormat.Replace(Common.Ou, "")
                userNameinNTFormat = userNameinNTFormat.Replace(Common.Dc, "")
                arrstrDisplayName = userNameinNTFormat.Split(",")
                strUserName = arrstrDisplayName(1) & Common.NT & arrstrDisplayName(0)
            Else
                ' When Common.Com is found at position Common.UserNameFirstChar the input is
                ' returned as it is; otherwise the same strip, split and swap as in the branch
                ' above applies.
                If userNameinNTFormat.IndexOf(Common.Com) <> Common.UserNameFirstChar Then
                    userNameinNTFormat = userNameinNTFormat.Replace(Common.Cn, "")
                    userNameinNTFormat = userNameinNTFormat.Replace(Common.Ou, "")
                    userNameinNTFormat = userNameinNTFormat.Replace(Common.Dc, "")
                    arrstrDisplayName = userNameinNTFormat.Split(",")
                    strUserName = arrstrDisplayName(1) & Common.NT & arrstrDisplayName(0)
                Else
                    strUserName = userNameinNTFormat
                End If
            End If
        End If
        GetUserNameinADORNTFormat = strUserName

        Exit Function
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetUserNameinADORNTFormat()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Function


    ''' <summary>
    ''' CheckOrReplaceFSSpecialCharacters checks for
    ''' invalid file system characters or to replace invalid file system
    ''' characters with underscore(_)
    ''' </summary>
    ''' <param name="inputValue"></param>
    ''' <param name="replace"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckOrReplaceFSSpecialCharacters( _
                                      ByRef inputValue As String, _
                                      ByVal replace As Boolean _
                                       ) As Boolean
        ' Returns whether inputValue contained at least one of the listed characters before any
        ' replacement. When replace is True it also rewrites the caller's string through the ByRef
        ' parameter, turning each listed character into "_"; for example "Q1: Sales/West?" returns
        ' True and becomes "Q1_ Sales_West_". A Nothing input throws on Contains, which is logged,
        ' and the result stays False.
        Dim invalidCharacters() As String = {"/", "\", ":", "*", "?", """", ",", "<", ">", "|"}
        Dim counter As Integer = 0
        Dim isInvalidCharFound As Boolean
        Try
            ' Exit For leaves at the first match, so the Else branch runs only while nothing has
            ' been found and the flag ends True exactly when some listed character is present.
            For counter = 0 To UBound(invalidCharacters)
                If inputValue.Contains(invalidCharacters(counter)) = True Then
                    isInvalidCharFound = True
                    Exit For
                Else
                    isInvalidCharFound = False
                End If
            Next
            'Here replacing invalid characters occurs
            If replace = True Then
                ' Replacement walks the list again without consulting the detection flag; when
                ' nothing was found it simply changes nothing.
                For counter = 0 To UBound(invalidCharacters)
                    If inputValue.Contains(invalidCharacters(counter)) = True Then
                        inputValue = inputValue.Replace(invalidCharacters(counter), "_")
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, _
                   "CheckOrReplaceFSSpecialCharacters()", _
                  Err.Number.ToString, ex.Message & "-" & inputValue)
        End Try
        Return isInvalidCharFound
    End Function

    ''' <summary>
    ''' CheckOrReplaceSPSpecialCharacters checks for
    ''' characters that SharePoint does not allow or replaces
    ''' those characters with underscore(_)
    ''' </summary>
    ''' <param name="inputValue"></param>
    ''' <param name="replace"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckOrReplaceSPSpecialCharacters( _
                                      ByRef inputValue As String, _
                                      ByVal replace As Boolean _
                                       ) As Boolean
        ' Same contract as CheckOrReplaceFSSpecialCharacters with a different character set; "R&D
        ' #2" returns True and, with replace set, becomes "R_D _2".
        Dim invalidCharacters() As String = {"#", "{", "}", "%", "~", "&"}
        Dim counter As Integer = 0
        Dim isInvalidCharFound As Boolean
        Try
            For counter = 0 To UBound(invalidCharacters)
                If inputValue.Contains(invalidCharacters(counter)) = True Then
                    isInvalidCharFound = True
                    Exit For
                Else
                    isInvalidCharFound = False
                End If
            Next
            'Here replacing invalid characters occurs
            If replace = True Then
                For counter = 0 To UBound(invalidCharacters)
                    If inputValue.Contains(invalidCharacters(counter)) = True Then
                        inputValue = inputValue.Replace(invalidCharacters(counter), "_")
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, _
                   "CheckOrReplaceSPSpecialCharacters()", _
                  Err.Number.ToString, ex.Message & "-" & inputValue)
        End Try
        Return isInvalidCharFound
    End Function

    ''' <summary>
    ''' This Function checks whether taskname has invalid character or not
    ''' </summary>
    ''' <param name="task_Name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsValidTaskname( _
        ByVal task_Name As String _
        ) As Boolean
        ' Scans task_Name for the listed characters, a set that adds "[", "]" and the apostrophe
        ' to the file-system set and leaves out "<". The returned value is the found flag itself:
        ' True when task_Name contains a listed character, as "Weekly[1]" does, and False
        ' otherwise. A Nothing name throws on Contains; that is logged and False is returned.
        Dim invalidCharacters() As String = {"/", "\", ":", "*", "?", """", ",", ">", "|", "[", "]", "'"}
        Dim counter As Integer = 0
        Dim isInvalidCharFound As Boolean
        Dim retVal As Boolean = False

        Try
            For counter = 0 To UBound(invalidCharacters)
                If task_Name.Contains(invalidCharacters(counter)) = True Then
                    isInvalidCharFound = True
                    Exit For
                Else
                    isInvalidCharFound = False
                End If
            Next
            retVal = isInvalidCharFound
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, _
                   "IsValidTaskname()", _
                  Err.Number.ToString, ex.Message & "-" & task_Name)
        End Try

        Return retVal


    End Function

    ''' <summary>
    ''' This Function checks for whether the given web application
    ''' Url is valid or not and if invalid Url logs relevant
    ''' error message
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsValidWebApplication( _
        ByVal url As String, Optional ByVal isApplyToOption As Boolean = False _
        ) As Boolean
        On Error GoTo ErrorHandler
        Dim retError As String = "Please ensure the following:" & vbCrLf & vbCrLf & "- URL is a valid web application URL." & vbCrLf & "- web application is extended." & vbCrLf & "- Currently logged on user account must be an Application Pool user account or" & vbCrLf & "  must be a member of Administrators group in SharePoint Server and Database Server"
        Dim isValidWebApp As Boolean = False
        Dim wa As SPWebApplication
        Dim waColl As SPWebApplicationCollection
        If Not (LCase(Trim(url)) Like "http://*" Or LCase(Trim(url)) Like "https://*") Then
            If isApplyToOption = False Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsValidWebApplication()", "Invalid URI. The format of the URL could not be determined. - " & url)
            End If
            Return False
        End If
        Dim tempUrl As String = url
        ' The input is made to end with Common.Slash so a URL given with or without it compares
        ' the same way against the response URIs below.
        tempUrl = IIf(tempUrl.EndsWith(Common.Slash), tempUrl, tempUrl & Common.Slash)
        ' The zone comes from the input URL, so each web application is compared by its URL for
        ' that zone rather than by its default-zone URL.
        Dim zone As SPUrlZone = FindUrlZone(url)
        ' Without a content service object the URL is treated as invalid and, unless silenced,
        ' logged below.
        If Not SPWebService.ContentService Is Nothing Then
            Dim spWebApplicationLocal As SPWebApplication = SPAdministrationWebApplication.Local
            ' Central Administration is compared first and separately from the loop over
            ' ContentService.WebApplications below.
            If LCase(spWebApplicationLocal.GetResponseUri(zone).ToString) = LCase(tempUrl) Then
                isValidWebApp = True
            Else
                waColl = SPWebService.ContentService.WebApplications
                ' Web applications whose Status is not Online are skipped, so a URL that only
                ' matches such an application is rejected.
                For Each wa In waColl
                    If Not wa Is Nothing Then
                        If wa.Status = SPObjectStatus.Online Then
                            If LCase(wa.GetResponseUri(zone).ToString) = LCase(tempUrl) Then
                                isValidWebApp = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

        Else
            isValidWebApp = False
        End If

        If isValidWebApp = False Then
            If Not isApplyToOption Then

                ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsValidWebApplication()", "Unable to connect to '" & tempUrl & "'. Please ensure the following: URL is a valid web application URL.")
            End If
        End If
        ' The explicit Return keeps normal flow from falling into ErrorHandler below.
        Return isValidWebApp
ErrorHandler:
        If Not isApplyToOption Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsValidWebApplication()", Err.Description)
        End If
        Return False
    End Function

    ''' <summary>
    ''' This Function checks whether the given weburl is valid or not 
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>     
    Public Function IsValidURL( _
        ByVal url As String, Optional ByVal isScheduledRun As Boolean = False, Optional ByVal needToShowErrorInMessageBox As Boolean = False _
        ) As Boolean
        ' Opens the site at url and accepts it when the opened web has a template, a Configuration
        ' other than -1, and a URL that equals, ignoring case, the input with one trailing
        ' Common.Slash removed. SPSite.OpenWeb without arguments opens the web that the
        ' constructor URL points into, so a page or folder URL below a web resolves to that web
        ' and fails the final comparison. needToShowErrorInMessageBox adds message boxes for an
        ' interactive caller. Both the SPWeb and the SPSite are disposed on the normal and the
        ' error path.
        On Error GoTo ErrorHandler
        Dim isUrlValid As Boolean
        Dim retError As String = "Please ensure the following:" & vbCrLf & vbCrLf & "- Valid site URL" & vbCrLf & "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbCrLf & "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbCrLf & "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbCrLf & "  Administrators group in SharePoint Server and Database Server"
        Dim web As SPWeb
        Dim site As SPSite = Nothing
        ' A blank URL returns False without a log entry; a message box appears only when one was
        ' requested.
        If Trim(url) = "" Then
            If needToShowErrorInMessageBox Then
                MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
            Return False
        End If
        ' A URL without an http or https scheme is logged and rejected before any SharePoint
        ' object is created.
        If Not LCase(Trim(url)) Like "http://*" And Not LCase(Trim(url)) Like "https://*" Then
            If needToShowErrorInMessageBox Then
                MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If

            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsValidURL()", "Invalid URI. The format of the URL could not be determined. - " & url)
            Return False

        End If
        'Remove / at end of Url
        If url.EndsWith(Common.Slash) Then
            ' One trailing Common.Slash is removed with Mid and the length minus one, so
            ' "/sites/a/" at the end becomes "/sites/a".
            url = Mid(url, 1, (Len(url) - 1))
        End If
        'Finding connection for perticuler URL
        site = New SPSite(Trim(url))
        web = site.OpenWeb
        ' Either condition rejects the URL before the URL comparison below is made.
        If web.WebTemplate = "" OrElse web.Configuration = -1 Then
            isUrlValid = False
        Else
            isUrlValid = True
        End If
        'Does not check the user's permission on this url                  
        If isUrlValid Then
            ' web.Url carries no trailing slash, which is why the input was trimmed above before
            ' this comparison.
            If LCase(web.Url.ToString) = LCase(url) Then
                isUrlValid = True
            Else
                isUrlValid = False
            End If
        End If
        If Not web Is Nothing Then
            ' The SPWeb is closed and disposed before the SPSite that opened it.
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        If Not site Is Nothing Then
            site.Dispose()
            site = Nothing
        End If
        If Not isUrlValid Then
            If needToShowErrorInMessageBox Then
                MsgBox("Unable to connect to '" & Trim(url) & "'. " & retError, MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If

            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsValidURL()", "Unable to connect to '" & Trim(url) & "'. Invalid URL.")

        End If
        Return isUrlValid
' Reached when a step above throws, for example the SPSite constructor or OpenWeb; the objects
' created so far are disposed, the same failure message is shown and logged, and False is
' returned.
ErrorHandler:
        If Not web Is Nothing Then
            web.Dispose()
        End If
        If Not site Is Nothing Then
            site.Dispose()
        End If
        If needToShowErrorInMessageBox Then
            MsgBox("Unable to connect to '" & Trim(url) & "'. " & retError, MsgBoxStyle.Exclamation, Common.Product._shortName)
        End If

        ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsValidURL()", "Unable to connect to '" & Trim(url) & "'. Invalid URL.")

        Return False
    End Function

    ''' <summary>
    ''' GetSharePointVersionNumber is a String function which gets published 
    ''' SharePoint version number  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSharePointVersionNumber() As String
        ' Reads the farm version through the Version property of the Central Administration web
        ' application; a failure is logged with a rights hint and an empty string is returned.
        Dim retValue As String
        Try
            retValue = SPAdministrationWebApplication.Local.Version.ToString()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, _
                                      "GetSharePointVersionNumber()", _
                                      "Unable to proceed. Ensure currently logged on user account is an Application Pool user account or a member of Administrators group in SharePoint Server and Database Server." _
                                      )
            Return ""
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Certificate validation callback in the RemoteCertificateValidationCallback shape: a server
    ''' certificate is accepted only when SslPolicyErrors is None, so a name mismatch or an
    ''' untrusted chain is refused.
    ''' </summary>
    Public Function SSLValidationResultCallback(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' GetWebCreatedDate is of DateTime data type. It gets the date of creation
    ''' of Web whose Url is passed as argument
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWebCreatedDate(ByVal url As String) As DateTime
        ' Opens the web at url, returns its Created value, and disposes both the SPWeb and the
        ' SPSite through Using even though the Return sits inside them. No exception is caught
        ' here, so a bad URL or missing rights reaches the caller; the GetReportMaximum methods
        ' catch it in their own Try blocks.
        Dim oSiteCollection As SPSite
        Dim oWeb As SPWeb
        oSiteCollection = New SPSite(url)
        Using oSiteCollection
            oWeb = oSiteCollection.OpenWeb
            Using oWeb
                Return oWeb.Created
            End Using
        End Using
    End Function

    ''' <summary>
    ''' GetFirstDateOfChangeLog this function return the first change date from this list
    ''' </summary>
    ''' <param name="List"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFirstDateOfChangeLog(ByVal list As SPList) As DateTime
        ' Asks the list's change log for changes of all change types and object types through
        ' SPChangeQuery(True, True), and turns the first returned change's token into a date with
        ' GetFirstChangeTime. Failures are logged and DateTime.MinValue is returned; an empty
        ' change log also ends as MinValue because GetFirstChangeTime returns Nothing for a
        ' DateTime.
        Dim changes As SPChangeCollection
        Dim query
        Dim time As DateTime
        Try
            query = New SPChangeQuery(True, True)
            changes = list.GetChanges(query)
            time = GetFirstChangeTime(changes)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, _
                     "GetFirstDateOfChangeLog()", "Unable to get token for " _
                     & list.ToString, ex.Message)
            Return DateTime.MinValue
        End Try
        Return time

    End Function


    ''' <summary>
    ''' GetFirstDateOfChangeLog this function return the first change date from this web
    ''' </summary>
    ''' <param name="web"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFirstDateOfChangeLog(ByVal web As SPWeb) As DateTime
        ' Same steps as the SPList overload, applied to the whole web's change log; the log entry
        ' names web.Name.
        Dim changes As SPChangeCollection
        Dim query
        Dim time As DateTime
        Try
            query = New SPChangeQuery(True, True)
            changes = web.GetChanges(query)
            time = GetFirstChangeTime(changes)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, _
                     "GetFirstDateOfChangeLog()", "Unable to get token for " _
                     & web.Name.ToString, ex.Message)
            Return DateTime.MinValue
        End Try
        Return time
    End Function

    ''' <summary>
    ''' GetFirstChangeTime is DateTime function which used to get the first change made on the SharePoint site
    ''' </summary>
    ''' <param name="changes">GetChanges collection</param>
    ''' <returns>DateTime</returns>
    ''' <remarks></remarks>
    Public Function GetFirstChangeTime(ByVal changes As SPChangeCollection) As DateTime
        ' Takes the first change in the collection, renders its ChangeToken as text, splits it on
        ' ";" and reads the fourth field as a tick count for New DateTime. A Nothing or empty
        ' collection, a token with fewer than four fields or a non-numeric field all end with
        ' Nothing, which for DateTime is DateTime.MinValue.
        Dim tokenParts As String() = Nothing
        Dim change As SPChange = Nothing
        Dim ctoken As String
        Try
            If Not changes Is Nothing AndAlso changes.Count > 0 Then
                change = changes(0)

                ctoken = change.ChangeToken.ToString
                tokenParts = ctoken.Split(";")
                Return New DateTime(Convert.ToInt64(tokenParts(3)))
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetFirstChangeTime", ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' This Functino returns the maximum number of days allowed for the given report based upon the 
    ''' report name passed
    ''' </summary>
    ''' <param name="ReportName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReportMaximumDays(ByVal ReportName As String, ByVal url As String) As Integer
        ' Gives the largest day count a report's range may use: for the listed names it is the
        ' whole days from the web's creation date to today, raised to 1 when the web was created
        ' today. For example a web created on the 3rd yields 7 on the 10th. Names outside the
        ' cases return 0, and after an exception is logged the function reaches End Function,
        ' which also returns 0.
        Try

            Dim maxDays As Integer
            Dim webcreateddate As DateTime
            Dim varIsSet As Boolean = False
            Select Case ReportName
                Case "Site User Logon", "Checked Out Documents (Library only)", "List Hits", "List Visits"
                    webcreateddate = GetWebCreatedDate(url)
                    maxDays = (Date.Now.Date - webcreateddate.Date).Days
                    ' A web created today gives a difference of 0, which becomes 1; the same
                    ' adjustment is repeated in the cases below.
                    If maxDays = 0 And webcreateddate.Date = Date.Now.Date Then
                        maxDays = 1
                    End If
                Case "Audit Visited Items", "Audit Updated Items", "Audit Created Items",
                "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed",
                "Audit Item Actions", "Audit Custom Events"
                    webcreateddate = GetWebCreatedDate(url)
                    maxDays = (Date.Now.Date - webcreateddate.Date).Days
                    If maxDays = 0 And webcreateddate.Date = Date.Now.Date Then
                        maxDays = 1
                    End If

                Case "List Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage",
                "Page Hits - Monthly Usage", "Site Hits Summary", "Site Visitors", "Page Hits", "Site Usage Summary", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed",
                "List Workflow Status - In Progress",
                "List Workflow Status - Not Started",
                "List Workflow Status - Failed",
                "List Workflow Status - Error Occurred",
                "List Workflow Status - Canceled"
                    webcreateddate = GetWebCreatedDate(url)
                    maxDays = (Date.Now.Date - webcreateddate.Date).Days
                    If maxDays = 0 And webcreateddate.Date = Date.Now.Date Then
                        maxDays = 1
                    End If
                Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search",
                "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes",
                "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed",
                "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed"
                    webcreateddate = GetWebCreatedDate(url)
                    maxDays = (Date.Now.Date - webcreateddate.Date).Days
                    If maxDays = 0 And webcreateddate.Date = Date.Now.Date Then
                        maxDays = 1
                    End If
                Case "Page Visits"
                    ' For the farm-wide scope the limit comes from the creation date of the
                    ' Central Administration root web, opened through its default-zone URL. If
                    ' Common.CheckUserPermissionInSharePoint returns a non-empty message, the
                    ' limit is the fixed 1000 days instead.
                    If Common.GReportScope = "All web applications" Then
                        Dim permissionError As String = ""
                        permissionError = Common.CheckUserPermissionInSharePoint
                        If permissionError = "" Then
                            Dim spWebApplicationLocal As SPWebApplication = SPAdministrationWebApplication.Local
                            Using oSite As SPSite = New SPSite(spWebApplicationLocal.GetResponseUri(SPUrlZone.Default).ToString)
                                Using oWeb As SPWeb = oSite.OpenWeb
                                    webcreateddate = oWeb.Created
                                End Using
                            End Using
                            maxDays = (Date.Now.Date - webcreateddate.Date).Days
                        Else
                            maxDays = 1000
                        End If
                    Else
                        webcreateddate = GetWebCreatedDate(url)
                        maxDays = (Date.Now.Date - webcreateddate.Date).Days
                    End If
                    If maxDays = 0 And webcreateddate.Date = Date.Now.Date Then
                        maxDays = 1
                    End If

                Case "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"
                    webcreateddate = GetWebCreatedDate(url)

                    maxDays = (Date.Now.Date - webcreateddate.Date).Days
                    If maxDays = 0 And webcreateddate.Date = Date.Now.Date Then
                        maxDays = 1
                    End If
                Case Else
            End Select

            Return maxDays
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetReportMaximumDays()", ex.Message)
        End Try


    End Function

    Public Function GetDatabaseName() As String
        ' Reads the database name from CustomSettings.xml in a subfolder of the path returned by
        ' Common.RetrieveDataFromConfiguration, deserialised as CustomConfiguration. Without that
        ' file the name is a fixed prefix joined with this machine's name, so each server gets its
        ' own default. A read or deserialisation error is logged and an empty string is returned.
        Dim databaseName As String = String.Empty
        Try
            Dim configPath As String
            configPath = Common.RetrieveDataFromConfiguration()
            ' The file test comes before the serializer is built, so a missing file goes straight
            ' to the default name.
            If File.Exists(configPath + "\SharePoint Farm Reporter Settings\CustomSettings.xml") Then
                Dim serializer As New XmlSerializer(GetType(CustomConfiguration))
                Dim Reader As TextReader = New StreamReader(configPath + "\SharePoint Farm Reporter Settings\CustomSettings.xml")
                Dim customSettings As CustomConfiguration = DirectCast(serializer.Deserialize(Reader), CustomConfiguration)
                Reader.Close()

                databaseName = customSettings.Application.DatabaseName
            Else
                databaseName = "SharePointFarmReporterData-" & System.Environment.MachineName

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetDatabaseName()", ex.Message)
        End Try
        Return databaseName
    End Function

    ''' <summary>
    ''' Aggregates one IIS W3C log file into UsageHitsTable plus Common.TaskTableName, keyed by
    ''' decoded, lower-cased URL stem and user. Records are kept when the stem starts with the
    ''' report root path and the log time lies in the FindStartAndEndDate window. Per key it counts
    ''' total hits, hits on the most recent day, hits in the last 31 days and GET page views by
    ''' named users. Progress goes to updater when Common._ProgressTaskName is empty and to
    ''' TaskEventSource otherwise, so the matching argument must be supplied; a Nothing there throws
    ''' and ends processing of the file through the outer Catch.
    ''' </summary>
    Public Sub GetUsageFromIIS(ByVal WebApp As SPWebApplication, ByVal logFile As String, ByVal webapplicationInstanceID As Integer, ByVal Alturl As SPAlternateUrl, Optional ByVal updater As ProcessStatusUpdater = Nothing, Optional ByVal processLogCount As Integer = 0, Optional ByVal logFileCount As Integer = 0, Optional ByVal TaskEventSource As TaskRunnerStatusUpdateEventSource = Nothing)
        Dim fileName As String()
        Dim counter As Integer = 0
        Dim fileNameWithExtension As String = ""
        ' The reader is a late-bound IISLog COM object, so members such as OpenLogFile,
        ' ReadLogRecord and AtEndOfLog are resolved at run time and a misspelt member fails only
        ' then.
        Dim myLog = CreateObject("MSWC.IISLog", "")

        Try
            ' The bare file name after the last backslash is used in the progress text; a failure
            ' here only leaves it empty.
            fileName = logFile.Split("\")
            fileNameWithExtension = fileName.GetValue(fileName.Length - 1)


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUsageFromIIS()", ex.Message)
        End Try
        Try
            ' These extensions are the ones IsPageViewComplaince accepts as page views; requests
            ' for other files do not raise GetMethodCount.
            Dim PageVisitsexclusionlistofextensions As New List(Of String)
            PageVisitsexclusionlistofextensions.Add(".aspx")
            PageVisitsexclusionlistofextensions.Add(".htm")
            PageVisitsexclusionlistofextensions.Add(".html")
            PageVisitsexclusionlistofextensions.Add(".txt")

            ' The file is opened for reading in W3C extended format for the given W3SVC site
            ' instance, and the first ReadLogRecord loads a record before the loop tests
            ' AtEndOfLog.
            myLog.OpenLogFile(logFile, IISLog.IOMode.ForReading, "W3SVC", webapplicationInstanceID, "W3C Extended Log File Format")
            myLog.ReadLogRecord()
            ' In-memory staging table; the bulk copy destination comes from the table-name string
            ' passed to BulkCopyToSql, not from "Data".
            Dim reportdtTable As New DataTable("Data")
            ' pk(1) declares two slots, 0 and 1, so the primary key is the URL and UserName pair
            ' that rows.Find looks up.
            Dim pk(1) As DataColumn
            Dim col As New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "URL"
            reportdtTable.Columns.Add(col)
            pk(0) = col
            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "UserName"
            reportdtTable.Columns.Add(col)
            pk(1) = col

            ' Column order matters: BulkCopyToSql sets no mappings and maps by position, so these
            ' seven columns must line up with the destination table.
            reportdtTable.Columns.Add("TotalHits", Type.GetType("System.Int32"))
            reportdtTable.Columns.Add("RecentDate", Type.GetType("System.DateTime"))
            reportdtTable.Columns.Add("RecentDayHits", Type.GetType("System.Int32"))
            reportdtTable.Columns.Add("Last31Dayhits", Type.GetType("System.Int32"))
            reportdtTable.Columns.Add("GetMethodCount", Type.GetType("System.Int32"))
            reportdtTable.PrimaryKey = pk
            Dim ReportStartDate As New DateTime()
            Dim ReportEndDate As New DateTime()
            ' Fills the ByRef start and end from Common.CollectDataFor before the loop; records
            ' outside that window are not counted.
            FindStartAndEndDate(ReportStartDate, ReportEndDate)
            Dim logDate As DateTime
            Dim ReportURI As New Uri(Common.GReportURL)
            ' rootURL is the decoded path of the report URL, for example "/sites/hr" for a report
            ' on that site collection, fixed before the loop starts rewriting Common.GReportURL.
            Dim rootURL As String = System.Web.HttpUtility.UrlDecode(ReportURI.AbsolutePath)
            ' A fresh copy of the current culture without user overrides gives a writable
            ' NumberFormatInfo; with zero decimals the "n" format prints 12345 as "12,345" under
            ' an English culture.
            Dim logCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, False)
            Dim LogNumberFormatInfo As System.Globalization.NumberFormatInfo = logCulture.NumberFormat
            LogNumberFormatInfo.NumberDecimalDigits = 0
            Dim logUriStem As String
            Dim logUsername As String
            Dim logMethod As String
            Do While Not myLog.AtEndOfLog
                ' Cancellation is checked before each record; after CancelProcess the loop exits
                ' and the rows gathered so far are still bulk-copied below.
                If UniversalUpdater.IsCancelRequested Then
                    UniversalUpdater.CancelProcess()
                    Exit Do
                End If
                ' counter counts records read from this file, including those filtered out, and
                ' appears in the progress text.
                counter = counter + 1
                If (String.IsNullOrEmpty(Common._ProgressTaskName)) Then
                    updater.OnProcessStatusUpdate("Processing " & fileNameWithExtension & " (" & processLogCount.ToString("n", LogNumberFormatInfo) & " of " & logFileCount.ToString("n", LogNumberFormatInfo) & ")..." & vbCrLf & vbCrLf & counter.ToString("n", LogNumberFormatInfo) & " log entries processed in this file so far.", 0)
                Else
                    TaskEventSource.OnTaskRunnerStatusUpdate("Processing " & fileNameWithExtension & " (" & processLogCount.ToString("n", LogNumberFormatInfo) & " of " & logFileCount.ToString("n", LogNumberFormatInfo) & ")..." & vbCrLf & counter.ToString("n", LogNumberFormatInfo) & " log entries processed in this file so far.", 0)
                End If
                ' The COM object's date is converted to a .NET DateTime for the range test below.
                logDate = Convert.ToDateTime(myLog.DateTime)
                logUriStem = myLog.uristem
                logUsername = myLog.Username
                logMethod = myLog.method

                ' Records without a user name are booked under "System", the name the
                ' System-activity switch filters further down.
                If IsDBNull(logUsername) OrElse String.IsNullOrEmpty(logUsername) Then
                    logUsername = "System"
                End If
                logUriStem = System.Web.HttpUtility.UrlDecode(logUriStem)
                ' This rewrites the shared Common.GReportURL on each record, lower-cased and
                ' without trailing slashes; rootURL was computed before the loop, so only later
                ' readers of Common.GReportURL see the change.
                Common.GReportURL = LCase(Common.GReportURL).TrimEnd("/")
                logUriStem = LCase(logUriStem)
                Dim IsPageViewcomplaince As Boolean = False
                ' Requests under /_vti_bin/ are never counted as page views.
                If Not logUriStem.Contains("/_vti_bin/") Then
                    IsPageViewcomplaince = CommonFunctions.IsPageViewComplaince(logUriStem, logMethod, PageVisitsexclusionlistofextensions)
                End If

                ' The prefix test ignores case; the date test is inclusive at both ends, which
                ' suits the 23:59:59 end times produced by FindStartAndEndDate.
                If logUriStem.StartsWith(rootURL, StringComparison.InvariantCultureIgnoreCase) AndAlso _
                        logDate >= ReportStartDate And logDate <= ReportEndDate Then
                    Dim rows As DataRowCollection = reportdtTable.Rows
                    Dim row As DataRow

                    ' Find only sees rows still in memory, because the table is cleared after each
                    ' 1000-row flush; one URL and user pair can therefore reach SQL in several
                    ' rows, which UpdateUsageTotalHitsTable later sums.
                    row = rows.Find(New Object() {logUriStem, logUsername})
                    Dim total As Integer = 1
                    Dim recentDayHits As Integer = 1
                    Dim last31DayHits As Integer = 1
                    Dim getMethodCount As Integer = 1
                    If row IsNot Nothing Then

                        ' Values read through row(...) are Object, so the additions and
                        ' comparisons bind late; CInt converts the results back for storage.
                        total = CInt(row("TotalHits") + 1)
                        Dim recentDate As DateTime
                        Dim last31DaysStart As DateTime
                        ' Worked case for an existing row with RecentDate the 5th and
                        ' RecentDayHits 3: a record on the 6th moves RecentDate to the 6th with 1
                        ' hit, a record on the 5th gives 4, and one on the 4th leaves 3 unchanged.
                        If logDate.Date > row("RecentDate").Date Then
                            recentDate = logDate
                            recentDayHits = 1
                        ElseIf logDate.Date = row("RecentDate") Then
                            recentDate = CDate(row("RecentDate"))
                            recentDayHits = CInt(row("RecentDayHits") + 1)
                        Else
                            recentDate = CDate(row("RecentDate"))
                            recentDayHits = CInt(row("RecentDayHits"))
                        End If
                        ' The 31-day window is measured back from the current time, not from
                        ' ReportEndDate.
                        last31DaysStart = DateTime.Now.AddDays(-31)
                        If logDate.Date >= last31DaysStart.Date Then
                            last31DayHits = CInt(row("Last31DayHits") + 1)
                        Else
                            last31DayHits = CInt(row("Last31DayHits"))
                        End If
                        ' GET page views by named users raise GetMethodCount; records by "System"
                        ' or for other files leave the stored count as it is.
                        If IsPageViewcomplaince And logUsername <> "System" Then
                            getMethodCount = CInt(row("GetMethodCount") + 1)
                        End If
                        ' BeginEdit and EndEdit apply the field updates as one row change.
                        row.BeginEdit()
                        row("TotalHits") = total
                        row("RecentDate") = recentDate.Date
                        row("RecentDayHits") = recentDayHits
                        row("Last31Dayhits") = last31DayHits
                        If IsPageViewcomplaince And logUsername <> "System" Then
                            row("GetMethodCount") = getMethodCount
                        End If
                        row.EndEdit()

                    Else
                        ' For a new key, a named user's page view starts GetMethodCount at 1 and
                        ' other records start it at 0. Rows for "System" are skipped when
                        ' Common.SystemActivityForUsageReport is True, a flag
                        ' GetUsageReportSettings fills from the DoNotIncludeSystemActivities
                        ' setting.
                        If IsPageViewcomplaince And logUsername <> "System" Then
                            ' logDate is read again from the COM record here, and only its Date
                            ' part is stored.
                            logDate = myLog.DateTime()
                            If logUsername = "System" And Not Common.SystemActivityForUsageReport Then
                                reportdtTable.Rows.Add(logUriStem, logUsername, total, logDate.Date, recentDayHits, last31DayHits, getMethodCount)
                            ElseIf logUsername = "System" And Common.SystemActivityForUsageReport Then
                            Else
                                reportdtTable.Rows.Add(logUriStem, logUsername, total, logDate.Date, recentDayHits, last31DayHits, getMethodCount)

                            End If
                        Else
                            logDate = myLog.DateTime()
                            If logUsername = "System" And Not Common.SystemActivityForUsageReport Then
                                reportdtTable.Rows.Add(logUriStem, logUsername, total, logDate.Date, recentDayHits, last31DayHits, 0)
                            ElseIf logUsername = "System" And Common.SystemActivityForUsageReport Then
                            Else
                                reportdtTable.Rows.Add(logUriStem, logUsername, total, logDate.Date, recentDayHits, last31DayHits, 0)

                            End If
                        End If
                    End If
                End If
                ' The row count grows by at most one per record, so the equality test catches the
                ' 1000 mark and keeps the in-memory table small.
                If (reportdtTable.Rows.Count = 1000) Then
                    BulkCopyToSql(reportdtTable, 1000, "UsageHitsTable" & Common.TaskTableName & "")
                    reportdtTable.Rows.Clear()
                End If

                ' The read at the end of the body pairs with the read before the loop, so the
                ' AtEndOfLog test sees the position after the latest record.
                myLog.ReadLogRecord()
            Loop
            ' Writes the remainder, which may be fewer than 1000 rows or none.
            BulkCopyToSql(reportdtTable, reportdtTable.Rows.Count, "UsageHitsTable" & Common.TaskTableName & "")
            reportdtTable.Rows.Clear()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUsageFromIIS()", ex.Message)

        Finally
            ' Log files are closed in Finally, so an exception or a cancellation still releases
            ' the file.
            myLog.CloseLogFiles(IISLog.IOMode.ForReading)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the rows of table to tablename in the application database with SqlBulkCopy, opening
    ''' a new connection for each call. No column mappings are set, so source columns map to
    ''' destination columns by position. BulkCopyTimeout 0 removes the time limit, and a BatchSize
    ''' of 0, which arrives when a remainder is empty, sends everything as one batch. Errors are
    ''' logged and not rethrown, and callers clear their rows afterwards, so a batch that failed is
    ''' not written again.
    ''' </summary>
    Private Sub BulkCopyToSql(table As DataTable, batchSize As Integer, tablename As String)
        Try

            Using conn As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                Using bc As New SqlClient.SqlBulkCopy(conn)
                    bc.BulkCopyTimeout = 0
                    bc.BatchSize = batchSize
                    bc.DestinationTableName = tablename
                    bc.WriteToServer(table)
                    bc.Close()

                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "BulkCopyToSql", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Distributes the collected hits to webs once the asynchronous call behind
    ''' populateWebUrlsResult has finished: it reads the stored web URLs from ListOfURL plus
    ''' Common.TaskTableName, the table PopulateWebUrlsIntoDatabase writes, and passes each decoded
    ''' server path to UpdateUsageTotalHitsTable. Each of those calls moves the hit rows it matches
    ''' out of UsageHitsTable, so the descending id order decides which web claims a row: webs with
    ''' higher ids take their pages first.
    ''' </summary>
    Public Sub WriteUsageDetails(ByVal WebApp As SPWebApplication)
        Try

            Dim webPath As String
            ' EndInvoke blocks until that call completes and rethrows its exception if it failed,
            ' which the outer Catch logs.
            populateWebUrlsInvoker.EndInvoke(populateWebUrlsResult)
            Using cn As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                Using cmd As New SqlClient.SqlCommand("select distinct AbsoluteUrl,id from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", cn)
                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            Try
                                webPath = String.Empty
                                ' A row whose URL is NULL or not absolute throws here; the inner
                                ' Catch logs it and reading continues with the next row.
                                Dim absoluteUrl As String = rdr.GetString(0)
                                Dim uri As New Uri(absoluteUrl)
                                webPath = uri.AbsolutePath
                                webPath = System.Web.HttpUtility.UrlDecode(webPath)
                                If Not String.IsNullOrEmpty(webPath) Then
                                    UpdateUsageTotalHitsTable(webPath)
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "WriteUsageDetails()", "WebUrl might be null", ex.Message)
                            End Try
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "WriteUsageDetails()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' FindStartAndEndDate is used to find the start and ending date of report
    ''' </summary>
    ''' <param name="StartDate"></param>
    ''' <param name="EndDate"></param>
    ''' <remarks></remarks>
    Public Sub FindStartAndEndDate(ByRef StartDate As DateTime, ByRef EndDate As DateTime)
        ' Turns Common.CollectDataFor into a local-time window written to the ByRef arguments: the
        ' start is midnight except for the custom choices, and the end is either now or 23:59:59
        ' of the last day. Common.ReportDays supplies N for the N-day, N-week and N-month choices.
        ' An unknown CollectDataFor leaves both arguments as passed, which for the callers here is
        ' the default DateTime, so no log record falls in the window.
        Try

            If Common.CollectDataFor = "Today" Then
                StartDate = Date.Now.Date
                ' Example for Today on the 10th: the 10th at 00:00:00 through the 10th at
                ' 23:59:59.
                EndDate = StartDate.AddDays(1).AddSeconds(-1)

            ElseIf Common.CollectDataFor = "Yesterday" Then
                StartDate = Date.Now.Date.AddDays(-1)
                EndDate = StartDate.AddDays(1).AddSeconds(-1)

            ElseIf Common.CollectDataFor = "This Week" Then

                StartDate = Now.Date
                Dim firstDayOfWeek As Object

                ' FirstDayOfWeek is held in an Object, so the loop's comparison with DayOfWeek is
                ' resolved at run time.
                firstDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                ' Steps back a day at a time to the culture's first day of the week; on a
                ' Wednesday under a Sunday-first culture that is three days, to Sunday at
                ' midnight.
                Do While StartDate.DayOfWeek <> firstDayOfWeek
                    StartDate = StartDate.AddDays(-1)
                Loop

                ' This Week ends at the current moment, not at the end of the week.
                EndDate = Date.Now


            ElseIf Common.CollectDataFor = "Last Week" Then
                StartDate = Now.Date
                Dim firstDayOfWeek As Object
                firstDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                Do While StartDate.DayOfWeek <> firstDayOfWeek
                    StartDate = StartDate.AddDays(-1)
                Loop

                ' From this week's first day it goes back seven days for the start and ends one
                ' second before this week began, covering the whole previous week.
                StartDate = StartDate.AddDays(-7)
                EndDate = StartDate.AddDays(7)
                EndDate = EndDate.AddSeconds(-1)

            ElseIf Common.CollectDataFor = "Custom Date" Or Common.CollectDataFor = "Custom" Then
                ' The custom start keeps whatever time of day Common.ReportStartDate carries,
                ' while the end is stretched to the last second of Common.ReportEndDate's day.
                StartDate = Common.ReportStartDate

                EndDate = Common.ReportEndDate.Date
                EndDate = EndDate.AddDays(1).AddSeconds(-1)

            ElseIf Common.CollectDataFor = "Last N Days" Then
                ' With N = 7 on the 10th the window runs from the 3rd at midnight to now, spanning
                ' eight calendar dates including today.
                StartDate = Date.Now.Date.AddDays(Common.ReportDays * -1)
                EndDate = Date.Now

            ElseIf Common.CollectDataFor = "This Month" Then
                EndDate = DateTime.Now
                ' Going back Day - 1 days from now and dropping the time gives the 1st of this
                ' month at midnight; on the 10th that is 9 days back.
                StartDate = EndDate.AddDays((EndDate.Day - 1) * -1).Date
                EndDate = DateTime.Now

            ElseIf Common.CollectDataFor = "Last Month" Then
                EndDate = Date.Now
                ' Going back Day days lands on the last day of the previous month and ends at
                ' 23:59:59 of that day. On the 15th it goes back 15 days.
                EndDate = EndDate.AddDays(EndDate.Day * -1).Date.AddDays(1).AddSeconds(-1)
                Dim daysInLastMonth As Integer = Date.DaysInMonth(EndDate.Year, EndDate.Month)
                ' The start goes back one day fewer than the month's length from the month's last
                ' day; for February in a non-leap year that is 27 days from the 28th, reaching the
                ' 1st.
                StartDate = EndDate.AddDays((daysInLastMonth - 1) * -1).Date

            ElseIf Common.CollectDataFor = "Last N Weeks" Then
                StartDate = Now.Date
                Dim firstDayOfWeek As Object
                firstDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                Do While StartDate.DayOfWeek <> firstDayOfWeek
                    StartDate = StartDate.AddDays(-1)
                Loop

                ' N counts the current partial week as one: for N = 2 on a Wednesday with Sunday
                ' first, 7 plus 3 days back from now reaches the previous Sunday at midnight.
                Dim totalDaysInLastNWeeks As Integer = 7 * (Common.ReportDays - 1)
                totalDaysInLastNWeeks = totalDaysInLastNWeeks + (Date.Now.Date - StartDate.Date).TotalDays
                EndDate = Date.Now
                StartDate = EndDate.AddDays(totalDaysInLastNWeeks * -1).Date

            ElseIf Common.CollectDataFor = "Last N Months" Then
                EndDate = DateTime.Now
                Dim totalDaysInLastNMonths As Integer = 0
                ' Common.ReportDays holds N here. Adds the lengths of the N - 1 previous
                ' months, using each month's own year.
                For monthCnt = 1 To Common.ReportDays - 1
                    totalDaysInLastNMonths = totalDaysInLastNMonths + (Date.DaysInMonth(EndDate.AddMonths(-monthCnt).Year, EndDate.AddMonths(-monthCnt).Month))
                Next
                ' Worked case for N = 2 on April 10: March adds 31, plus 9 for the days before the
                ' 10th, so 40 days back from now gives March 1 at midnight. With N = 1 the loop
                ' adds nothing and the start is the 1st of this month.
                StartDate = EndDate.AddDays((totalDaysInLastNMonths + Date.Now.Day - 1) * -1).Date
                EndDate = Date.Now
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "FindStartAndEndDate()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enumerates the webs of every site collection in application and bulk-copies their
    ''' server-relative and absolute URLs into ListOfURL plus Common.TaskTableName, with a local
    ''' auto-increment id starting at 1. A failure on one web or one site collection is logged and
    ''' the enumeration moves on; each SPWeb and each enumerated SPSite is disposed in Finally.
    ''' </summary>
    Public Sub PopulateWebUrlsIntoDatabase(ByVal application As SPWebApplication)
        Try

            Dim colIdentity As DataColumn
            Dim listOfURLTable As DataTable = New DataTable("URLData")
            colIdentity = listOfURLTable.Columns.Add("id", Type.GetType("System.Int32"))
            colIdentity.AutoIncrement = True
            colIdentity.AutoIncrementSeed = 1
            colIdentity.AutoIncrementStep = 1
            listOfURLTable.Columns.Add("URL", Type.GetType("System.String"))
            listOfURLTable.Columns.Add("AbsoluteUrl", Type.GetType("System.String"))
            Dim siteCollection As SPSiteCollection = application.Sites
            Dim applicationSite As SPSite = Nothing
            Dim currentZone As SPUrlZone = FindUrlZone(Common.GReportURL)
            For Each applicationSite In siteCollection
                Try
                    Try
                        ' The site collection is reopened by ID in the zone of Common.GReportURL,
                        ' so web.Url below gives URLs for that zone rather than for the default
                        ' zone.
                        Using site As SPSite = New SPSite(applicationSite.ID, currentZone)
                            Dim webDetails As SPWebCollection
                            webDetails = site.AllWebs

                            Dim web As SPWeb = Nothing
                            Dim cnt As Integer = 0
                            For Each web In webDetails

                                Try
                                    ' Passing Nothing for the auto-increment id lets the DataTable
                                    ' assign the next value; the column order must match the
                                    ' ListOfURL table because bulk copy maps by position.
                                    listOfURLTable.Rows.Add(Nothing, web.ServerRelativeUrl, web.Url)
                                    cnt = cnt + 1
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "PopulateWebUrlsIntoDatabase", "Web enumeration", ex.Message)
                                Finally
                                    If Not web Is Nothing Then
                                        web.Dispose()
                                        web = Nothing
                                    End If

                                    ' cnt restarts with each site collection while the table keeps
                                    ' rows from earlier ones, so a flush can carry more than 1000
                                    ' rows; the check sits in Finally so it also runs after a web
                                    ' that failed.
                                    If (cnt = 1000) Then
                                        BulkCopyToSql(listOfURLTable, cnt, "ListOfURL" & Common.TaskTableName)
                                        listOfURLTable.Rows.Clear()
                                        cnt = 0
                                    End If
                                End Try
                            Next
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "PopulateWebUrlsIntoDatabase", "Site enumeration", ex.Message)
                    End Try
                Finally
                    If Not applicationSite Is Nothing Then
                        applicationSite.Dispose()
                        applicationSite = Nothing
                    End If
                End Try
            Next
            ' The remainder is flushed after the loop; an empty table here gives a BatchSize of 0.
            BulkCopyToSql(listOfURLTable, listOfURLTable.Rows.Count, "ListOfURL" & Common.TaskTableName)
            listOfURLTable.Rows.Clear()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "PopulateWebUrlsIntoDatabase", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Loads CustomSettings.xml, when present, and copies two of its settings to the ByRef
    ''' arguments: AllowIISParsing to IISBased and DoNotIncludeSystemActivities to SystemActivity.
    ''' The assignments sit in Finally, so a missing or unreadable file still sets both arguments
    ''' from a freshly constructed CustomConfiguration, whose default values then apply.
    ''' </summary>
    Public Sub GetUsageReportSettings(ByRef IISBased As Boolean, ByRef SystemActivity As Boolean)

        Dim customSettings As New CustomConfiguration
        Try
            Dim configPath As String
            configPath = Common.RetrieveDataFromConfiguration()
            Dim filePath As String = configPath + "\SharePoint Farm Reporter Settings\CustomSettings.xml"
            If File.Exists(filePath) Then

                Using reader As New StreamReader(filePath)
                    Dim deserializer As New XmlSerializer(GetType(CustomConfiguration))
                    customSettings = CType(deserializer.Deserialize(reader), CustomConfiguration)
                    reader.Close()
                End Using
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUsageReportSettings", ex.Message)
        Finally
            IISBased = customSettings.Application.AllowIISParsing
            SystemActivity = customSettings.Application.DoNotIncludeSystemActivities
        End Try

    End Sub
    ''' <summary>
    ''' UpdateUsageTotalHitsTable updates the hits/visits of pages for each
    ''' visitor end user hence a user visits multiple pages the visits will be 
    ''' cumilative fashion and updated as visits 
    ''' </summary>
    ''' <param name="webUrl"></param>
    ''' <remarks></remarks>
    Private Sub UpdateUsageTotalHitsTable(ByVal webUrl As String)
        ' Rolls the hit rows of one web into UsersTotalHitsTable plus Common.TaskTableName, one
        ' row per user, then deletes those hit rows so later calls for other webs cannot count
        ' them again. For each user it sums TotalHits and GetMethodCount, takes the latest
        ' RecentDate, and joins the RecentDayHits summed on that date. Example: rows on the 3rd
        ' with 2 recent hits and on the 5th with 1 and 4 give RecentDate the 5th and 5 recent-day
        ' hits.
        Try
            Dim strSql As String

            Using cn As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                Using cm As New SqlClient.SqlCommand
                    cm.Connection = cn
                    ' The insert names no target columns, so the six selected values fill
                    ' UsersTotalHitsTable in its column order: web path, user, total, recent date,
                    ' recent-day hits, page views. The left outer join keeps a user even when no
                    ' row matches on the date, leaving recent-day hits NULL.
                    cm.CommandText = "insert into UsersTotalHitsTable" & Common.TaskTableName & " select @webUrl,a.UserName,a.ttotal,a.rdate,b.rdayhits,a.GetMethodCount from " & _
                                     " (SELECT [UserName],sum([TotalHits]) as ttotal,sum([GetMethodCount]) as GetMethodCount,max(RecentDate) as rdate FROM [UsageHitsTable" & Common.TaskTableName & _
                                    "] where (URL = @webPath or URL like @webUrlPattern) group by [UserName]) a " & _
                                " left outer join (select  [UserName],[RecentDate],sum([RecentDayHits]) as rdayhits FROM [UsageHitsTable" & Common.TaskTableName & "]  " & _
                                " where (URL = @webPath or URL like @webUrlPattern) group by [UserName],[RecentDate]) b " & _
                                " on a.userName=b.UserName and a.Rdate=b.RecentDate"
                    cm.Parameters.AddWithValue("@webUrl", webUrl)
                    ' The web's path and the paths below it match, not a sibling whose path
                    ' only starts with the same text. Pages of sub-webs below this path are
                    ' included unless an earlier call already removed them.
                    cm.Parameters.AddWithValue("@webPath", webUrl)
                    ' For the path "/" the trimmed text is empty and the pattern "/%" matches
                    ' every remaining URL; for "/sites/hr/" it becomes "/sites/hr/%".
                    cm.Parameters.AddWithValue("@webUrlPattern", webUrl.TrimEnd("/"c) & "/%")
                    cm.ExecuteNonQuery()
                End Using
            End Using

            Using sqlCn As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                ' The delete runs after the insert and uses the same two conditions, so the rows
                ' just summed are the ones removed.
                strSql = "Delete from [UsageHitsTable" & Common.TaskTableName & "] where (URL = @webPath or URL like @webUrlPattern)"
                Using cm As New SqlClient.SqlCommand(strSql, sqlCn)
                    cm.Parameters.AddWithValue("@webPath", webUrl)
                    cm.Parameters.AddWithValue("@webUrlPattern", webUrl.TrimEnd("/"c) & "/%")
                    cm.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateUsageTotalHitsTable", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Maps a two-digit month string, "01" to "12", to its English name with a trailing space, the
    ''' spelling MakeQueryForMonthlyReports expects before a year, as in "March 2021". Other input,
    ''' such as "3" without the leading zero, gives an empty string.
    ''' </summary>
    Public Function SelectMonthName(ByVal Monthvalue As String) As String
        Dim monthName As String = String.Empty
        Select Case (Monthvalue)
            Case "01"
                monthName = "January "
            Case "02"
                monthName = "February "
            Case "03"
                monthName = "March "
            Case "04"
                monthName = "April "
            Case "05"
                monthName = "May "
            Case "06"
                monthName = "June "
            Case "07"
                monthName = "July "
            Case "08"
                monthName = "August "
            Case "09"
                monthName = "September "
            Case "10"
                monthName = "October "
            Case "11"
                monthName = "November "
            Case "12"
                monthName = "December "
        End Select
        Return monthName
    End Function

    ''' <summary>
    ''' Reads one IIS W3C log file like GetUsageFromIIS but stores one unaggregated row per kept
    ''' record, with URL, user, date and a hit count of 1, into UsageHitsTable plus
    ''' Common.TaskTableName. The same root-path prefix, date window, "System" naming,
    ''' System-activity switch, 1000-row flushing and cancellation apply. No page-view test or
    ''' primary key is used, so two hits by one user on one page become two rows.
    ''' </summary>
    Public Sub GetMonthlyUsageFromIIS(ByVal WebApp As SPWebApplication, ByVal logFile As String, ByVal webapplicationInstanceID As Integer, ByVal alturl As SPAlternateUrl, Optional ByVal updater As ProcessStatusUpdater = Nothing, Optional ByVal processLogCount As Integer = 0, Optional ByVal logFileCount As Integer = 0, Optional ByVal TaskEventSource As TaskRunnerStatusUpdateEventSource = Nothing)
        Dim fileName As String()
        Dim counter As Integer = 0
        Dim fileNameWithExtension As String = ""
        Dim myLog = CreateObject("MSWC.IISLog", "")

        Try
            fileName = logFile.Split("\")
            fileNameWithExtension = fileName.GetValue(fileName.Length - 1)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthlyUsageFromIIS()", ex.Message)
        End Try
        Try
            myLog.OpenLogFile(logFile, IISLog.IOMode.ForReading, "W3SVC", webapplicationInstanceID, "W3C Extended Log File Format")
            myLog.ReadLogRecord()
            Dim reportdtTable As New DataTable("Data")
            reportdtTable.Columns.Add("URL", Type.GetType("System.String"))
            reportdtTable.Columns.Add("UserName", Type.GetType("System.String"))
            reportdtTable.Columns.Add("RecentDate", Type.GetType("System.DateTime"))
            reportdtTable.Columns.Add("RecentDayHits", Type.GetType("System.Int32"))

            Dim ReportStartDate As New DateTime()
            Dim ReportEndDate As New DateTime()
            FindStartAndEndDate(ReportStartDate, ReportEndDate)
            Dim logDate As DateTime
            Dim ReportURI As New Uri(Common.GReportURL)
            Dim rootURL As String = System.Web.HttpUtility.UrlDecode(ReportURI.AbsolutePath)
            Dim logCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, False)
            Dim LogNumberFormatInfo As System.Globalization.NumberFormatInfo = logCulture.NumberFormat
            LogNumberFormatInfo.NumberDecimalDigits = 0
            Dim logUriStem As String
            Dim logUsername As String
            Do While Not myLog.AtEndOfLog
                If UniversalUpdater.IsCancelRequested Then
                    UniversalUpdater.CancelProcess()
                    Exit Do
                End If
                counter = counter + 1
                If (String.IsNullOrEmpty(Common._ProgressTaskName)) Then
                    updater.OnProcessStatusUpdate("Processing " & fileNameWithExtension & " (" & processLogCount.ToString("n", LogNumberFormatInfo) & " of " & logFileCount.ToString("n", LogNumberFormatInfo) & ")..." & vbCrLf & vbCrLf & counter.ToString("n", LogNumberFormatInfo) & " log entries processed in this file so far.", 0)
                Else
                    TaskEventSource.OnTaskRunnerStatusUpdate("Processing " & fileNameWithExtension & " (" & processLogCount.ToString("n", LogNumberFormatInfo) & " of " & logFileCount.ToString("n", LogNumberFormatInfo) & ")..." & vbCrLf & counter.ToString("n", LogNumberFormatInfo) & " log entries processed in this file so far.", 0)
                End If
                logDate = Convert.ToDateTime(myLog.DateTime)
                logUriStem = myLog.uristem
                logUsername = myLog.Username


                If IsDBNull(logUsername) OrElse String.IsNullOrEmpty(logUsername) Then
                    logUsername = "System"
                End If
                logUriStem = System.Web.HttpUtility.UrlDecode(logUriStem)
                Common.GReportURL = LCase(Common.GReportURL).TrimEnd("/")
                logUriStem = LCase(logUriStem)

                If logUriStem.StartsWith(rootURL, StringComparison.InvariantCultureIgnoreCase) AndAlso _
                        logDate >= ReportStartDate And logDate <= ReportEndDate Then

                    Dim recentDayHits As Integer = 1
                    Dim Total As Integer = 1
                    Dim recentDate As DateTime
                    recentDate = myLog.DateTime()
                    ' Rows for "System" are dropped when Common.SystemActivityForUsageReport is
                    ' True; named users are added in either case.
                    If logUsername = "System" And Not Common.SystemActivityForUsageReport Then

                        reportdtTable.Rows.Add(logUriStem, logUsername, recentDate.Date, recentDayHits)
                    ElseIf logUsername = "System" And Common.SystemActivityForUsageReport Then
                    Else
                        reportdtTable.Rows.Add(logUriStem, logUsername, recentDate.Date, recentDayHits)
                    End If
                End If
                If (reportdtTable.Rows.Count = 1000) Then
                    BulkCopyToSql(reportdtTable, 1000, "UsageHitsTable" & Common.TaskTableName & "")
                    reportdtTable.Rows.Clear()
                End If

                myLog.ReadLogRecord()
            Loop
            BulkCopyToSql(reportdtTable, reportdtTable.Rows.Count, "UsageHitsTable" & Common.TaskTableName & "")
            reportdtTable.Rows.Clear()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUsageFromIIS()", ex.Message)

        Finally
            myLog.CloseLogFiles(IISLog.IOMode.ForReading)
        End Try
    End Sub

    ''' <summary>
    ''' Sets NULLs to 0 with one UPDATE per name in ColumnList, on a connection the caller has
    ''' already opened and still owns. Column names are bracketed but TableName is inserted as
    ''' given, so a table name with spaces must arrive bracketed. The loop sits inside one Try, so
    ''' the first failing column stops the rest.
    ''' </summary>
    Public Sub UpdateTableNullValuesToZero(ByVal connection As SqlClient.SqlConnection, ByVal ColumnList As List(Of String), ByVal TableName As String)
        Try
            For Each columnName As String In ColumnList
                Using cmd As New SqlClient.SqlCommand("  update " & TableName & " set [" & columnName & "] = 0 where [" & columnName & "]is null", connection)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateTableNullValuesToZero()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Appends a totals row to TableName: it lists the table's columns from sys.columns, removes
    ''' the seven named text and date columns, and inserts a row whose Web URL is 'Total' and whose
    ''' other listed columns hold SUM over the table. With remaining columns [March 2021] and [Total
    ''' Hits] it runs insert into T ([Web URL],[March 2021],[Total Hits]) Select 'Total', sum
    ''' ([March 2021]) as [March 2021], sum ([Total Hits]) as [Total Hits] from T. If no column
    ''' remains, LastIndexOf gives -1, Remove throws, and the error is logged with nothing inserted.
    ''' </summary>
    Public Sub CalculateColumnSum(ByVal TableName As String)
        Try
            Dim ColumnList As List(Of String)
            Using connection As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                ColumnList = New List(Of String)
                Dim sqlQuery As String
                sqlQuery = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                sqlQuery += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                sqlQuery += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                sqlQuery += "WHERE c.object_id = OBJECT_ID(@tableName)"
                Using cmd As New SqlClient.SqlCommand(sqlQuery, connection)
                    cmd.Parameters.AddWithValue("@tableName", TableName)
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            ColumnList.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                ' List.Remove drops the first matching entry and ignores absent names, so the same
                ' calls serve tables of different report types.
                ColumnList.Remove("Web URL")
                ColumnList.Remove("Web Title")
                ColumnList.Remove("Page URL")
                ColumnList.Remove("Last Accessed Date")
                ColumnList.Remove("UserName")
                ColumnList.Remove("List URL")
                ColumnList.Remove("List Name")
                Dim columns As String = String.Empty
                For count = 0 To ColumnList.Count - 1
                    columns = columns & "sum ([" & ColumnList(count) & "]) as [" & ColumnList(count) & "],"
                Next
                columns = columns.Remove(columns.LastIndexOf(","))
                Dim columnNames As String = String.Empty
                For count = 0 To ColumnList.Count - 1

                    columnNames = columnNames & "[" & ColumnList(count) & "]" & ","
                Next
                columnNames = columnNames.Remove(columnNames.LastIndexOf(","))

                Using cm As New SqlClient.SqlCommand(" insert into " & TableName & "( [Web URL]," & columnNames & _
                                                      "  )  Select 'Total'," & columns & " from " & TableName & " ", connection)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CalculateColumnSum()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a SELECT for a monthly usage table that puts month columns in calendar order. It
    ''' reads the column names of TableName plus Common.TaskTableName and takes a year from each
    ''' column whose last four characters parse as a number. Other columns keep their catalog order
    ''' at the front and [Total Hits] ends the list; for example [Web URL], [March 2022], [Total
    ''' Hits], [December 2021] give Select [Web URL],[December 2021],[March 2022],[Total Hits] from
    ''' TableName. An error, such as a column name shorter than four characters, is logged and an
    ''' empty string is returned.
    ''' </summary>
    Public Function MakeQueryForMonthlyReports(ByVal TableName As String) As String
        Dim queryForSelect As String = ""
        Dim year As Integer
        Dim isMatchingDigitAtEnd As Boolean
        Dim columnListWithoutTotalHits As List(Of String) = New List(Of String)
        Dim availableYearList As List(Of Integer) = New List(Of Integer)
        Dim listMonthname As List(Of String) = New List(Of String)
        listMonthname.Add("January ")
        listMonthname.Add("February ")
        listMonthname.Add("March ")
        listMonthname.Add("April ")
        listMonthname.Add("May ")
        listMonthname.Add("June ")
        listMonthname.Add("July ")
        listMonthname.Add("August ")
        listMonthname.Add("September ")
        listMonthname.Add("October ")
        listMonthname.Add("November ")
        listMonthname.Add("December ")
        Dim sqlQuery As String
        Try
            sqlQuery = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
            sqlQuery += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
            sqlQuery += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
            sqlQuery = sqlQuery & "WHERE c.object_id = OBJECT_ID(@tableName)"
            ' The catalog lookup runs on its own connection, closed before the query text is
            ' assembled.
            Using connection As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                Using cmd As New SqlClient.SqlCommand(sqlQuery, connection)
                    cmd.Parameters.AddWithValue("@tableName", TableName & Common.TaskTableName)
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            columnListWithoutTotalHits.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
            ' Total Hits is taken out here so it can be appended as the last column.
            columnListWithoutTotalHits.Remove("Total Hits")

            For Each columnName As String In columnListWithoutTotalHits
                isMatchingDigitAtEnd = False
                ' Remove(0, Length - 4) keeps the last four characters, so "March 2021" leaves
                ' "2021".
                isMatchingDigitAtEnd = Short.TryParse(columnName.Remove(0, columnName.Length - 4), year)
                If isMatchingDigitAtEnd And Not availableYearList.Contains(year) Then
                    availableYearList.Add(year)
                End If
            Next
            Dim tempQueryPart As String
            tempQueryPart = String.Empty
            ' Years are sorted ascending so months run in order across year boundaries.
            availableYearList.Sort()
            For Each year In availableYearList
                For Each monthText As String In listMonthname
                    ' A month column must match the month name, one space and the year exactly, as
                    ' SelectMonthName produces; matched columns leave the leading list so each
                    ' appears once.
                    If columnListWithoutTotalHits.Contains(monthText & year.ToString()) Then
                        tempQueryPart = tempQueryPart & "[" & monthText & year.ToString() & "],"
                        columnListWithoutTotalHits.Remove(monthText & year.ToString())
                    End If
                Next
            Next
            queryForSelect = "Select "
            For Each columnName In columnListWithoutTotalHits
                queryForSelect = queryForSelect & "[" & columnName & "]" & ","
            Next
            queryForSelect = queryForSelect & tempQueryPart
            queryForSelect = queryForSelect & "[" & "Total Hits" & "]" & " from " & TableName & ""
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeQueryForMonthlyReports()", ex.Message)
        End Try

        Return queryForSelect
    End Function

    ''' <summary>
    ''' For the four monthly usage reports, the number of weeks since the web at url was created:
    ''' days divided by 7, rounded by CInt to the nearest whole number with halves to even. For
    ''' example 24 days give 3.43 and so 3, while 18 days give 2.57 and so 3. Other names return 0,
    ''' and after an exception is logged the function reaches End Function and also returns 0.
    ''' </summary>
    Public Function GetReportMaximumWeeks(ByVal ReportName As String, ByVal url As String) As Integer
        Try

            Dim maxWeeks As Integer
            Dim webcreateddate As DateTime
            Select Case ReportName
                Case "List Hits - Monthly Usage", "Site Visitors - Monthly Usage",
                     "Site Hits Summary - Monthly Usage", "Page Hits - Monthly Usage"
                    webcreateddate = GetWebCreatedDate(url)
                    maxWeeks = CInt(((Date.Now.Date - webcreateddate.Date).Days) / 7)
                Case Else

            End Select
            Return maxWeeks
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetReportMaximumWeeks()", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetReportMaximumWeeks with 30-day months: 45 days give 1.5, which CInt rounds to 2,
    ''' and 75 days give 2.5, which rounds to 2 because halves go to the even number.
    ''' </summary>
    Public Function GetReportMaximumMonths(ByVal ReportName As String, ByVal url As String) As Integer
        Try

            Dim maxMonths As Integer
            Dim webcreateddate As DateTime
            Select Case ReportName
                Case "List Hits - Monthly Usage", "Site Visitors - Monthly Usage",
                     "Site Hits Summary - Monthly Usage", "Page Hits - Monthly Usage"
                    webcreateddate = GetWebCreatedDate(url)
                    maxMonths = CInt(((Date.Now.Date - webcreateddate.Date).Days) / 30)
                Case Else

            End Select
            Return maxMonths
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetReportMaximumWeeks()", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FindUrlZone returns the SPUrlZone of the given url
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindUrlZone(ByVal url As String) As SPUrlZone
        ' Finds the alternate access mapping zone that serves url: it looks up the owning web
        ' application and returns the zone of the first alternate URL that is a base of url. An
        ' empty url, "All", no matching alternate URL, or any exception gives SPUrlZone.Default,
        ' with exceptions logged.
        Dim zone As SPUrlZone = SPUrlZone.Default
        Try
            If String.IsNullOrEmpty(url) OrElse url = "All" Then
                Return SPUrlZone.Default
            End If
            Dim webApp As SPWebApplication = SPWebApplication.Lookup(New Uri(url))
            Dim requestUri As New Uri(url)
            Dim alturl As SPAlternateUrl
            For Each alturl In webApp.AlternateUrls
                ' IsBaseOf compares scheme, host, port and path prefix, so the first alternate URL
                ' in the collection that covers the request decides the zone.
                If alturl.Uri.IsBaseOf(requestUri) Then
                    Return alturl.UrlZone
                End If
            Next
        Catch ex As Exception
            zone = SPUrlZone.Default
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "FindUrlZone", url, ex.Message)
        End Try
        Return zone
    End Function


    ''' <summary>
    ''' IsPageViewComplaince checks whether the given URL is compliance to Page visit
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="listOfAllowedExtension"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsPageViewComplaince(ByVal url As String, ByVal method As String, ByVal listOfAllowedExtension As List(Of String)) As Boolean
        ' True only for a GET request, the method compared without case through LCase, whose URL
        ' ends with one of the given extensions: a GET of /sites/a/default.aspx is True, while a
        ' POST to it or a GET of a .pdf file is False. EndsWith here is case-sensitive;
        ' GetUsageFromIIS lower-cases the URL stem and passes lower-case extensions.
        Try
            If LCase(method) = "get" Then
                For Each filext As String In listOfAllowedExtension
                    If url.EndsWith(filext) Then
                        Return True
                    End If

                Next
            End If
            Return False

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "IsPageViewComplaince()", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets the entries present in the table and returns
    ''' a DataReader containing those entries
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <param name="connection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTableContentInfo(ByVal tableName As String, ByVal connection As SqlClient.SqlConnection) As SqlClient.SqlDataReader
        ' Runs select * on tableName with Common.TaskTableName appended, on the caller's open
        ' connection, and hands back the open reader. Disposing the command at the end of Using
        ' does not close the reader, so the caller owns it and must close it before the connection
        ' can run another command, unless multiple active result sets are enabled. On error the
        ' failure is logged and Nothing is returned.
        Dim retReader As SqlClient.SqlDataReader = Nothing
        Try
            Using command As New SqlClient.SqlCommand( _
                "select * from " & tableName & "" & Common.TaskTableName & "" _
                , connection)
                retReader = command.ExecuteReader()
                Return retReader
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetTableContentInfo()", ex.Message)
        End Try
        Return retReader
    End Function


    ''' <summary>
    ''' Its purpose is to route all the events which returned no information in the 
    ''' event description with their appropriate message which is going to be added to the 
    ''' UserErrorDescription table
    ''' </summary>
    ''' <param name="events"></param>
    ''' <param name="url"></param>
    ''' <remarks></remarks>
    Public Sub WriteListOfIntelligenceToTable(ByVal events As List(Of String), ByVal url As String)
        ' Records explanation rows for the given event ids in UserErrorDescriptionTable plus
        ' Common.TaskTableName, creating the table with [Event ID] and [Cause] columns when
        ' DoesTableExistsInDatabase reports it missing. Existing rows are loaded so the
        ' SqlCommandBuilder can derive an insert command; each id then gets a new row whose Cause
        ' comes from GetEventDescription. Ids are not checked against existing rows, so a repeated
        ' id adds another row, and an unknown id stores an empty Cause.
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim sqlComBuilder As SqlClient.SqlCommandBuilder
        Dim DescriptionTable As DataTable
        Dim dtr As DataRow
        Try
            Using connection As SqlClient.SqlConnection = OpenConnection(Common.AppDatabaseName, False, "", "")
                If Not DoesTableExistsInDatabase(connection, "UserErrorDescriptionTable" & Common.TaskTableName, "") Then
                    Using cmd As New SqlClient.SqlCommand("create table UserErrorDescriptionTable" & Common.TaskTableName & "([Event ID] varchar(100),[Cause] varchar(max)) ", connection)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                sqlDataAdapter = New SqlClient.SqlDataAdapter("SELECT * FROM UserErrorDescriptionTable" & Common.TaskTableName, connection)
                sqlComBuilder = New SqlClient.SqlCommandBuilder(sqlDataAdapter)
                DescriptionTable = New DataTable()
                sqlDataAdapter.Fill(DescriptionTable)

                For Each eventId As String In events
                    dtr = DescriptionTable.NewRow
                    Try
                        dtr("Event ID") = eventId
                        dtr("Cause") = GetEventDescription(eventId)

                    Catch ex As Exception
                        ' Setting dtr to Nothing makes Finally skip the add, so a failed row is
                        ' left out while the others are still written.
                        dtr = Nothing
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "WriteListOfIntelligenceToTable()", eventId, ex.Message)
                    Finally
                        If Not dtr Is Nothing Then
                            DescriptionTable.Rows.Add(dtr)
                            dtr = Nothing
                        End If
                    End Try
                Next
                ' Update sends an INSERT for each row added above; the loaded rows are unchanged
                ' and are not written back.
                sqlDataAdapter.Update(DescriptionTable)
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "WriteListOfIntelligenceToTable()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the error description for the supplied eventID
    ''' that is written to the UserErrorDescriptionTable
    ''' </summary>
    ''' <param name="itemid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetEventDescription(ByVal itemid As String)
        ' Looks up the user-facing explanation for a fixed event code; unknown codes give an empty
        ' string, which WriteListOfIntelligenceToTable stores as the cause.
        Select Case (itemid)
            Case "LDI01"
                Return "Unable to provide Item's URL, Name, Deleted By, etc., in this report to some items as Recycle Bin is disabled for the web application. There are no information of the deleted items in SharePoint."
            Case "LDI02"
                Return "Unable to provide Item's URL, Name, Deleted By, etc., in this report to some items as Recycle Bin doesn't have information about those items. The empty Recycle Bin will also cause the same behavior."
            Case "LDI03"
                Return "Some items would have blank 'Last Modified Date' and 'Last Modified By' field as those items haven't been modified since its creation. They were deleted by its very first version."
            Case "LDI04"
                Return "Change log timer job was not running properly or frequently to gather required information for this report."
            Case "IIS01"
                Return "You have extended web application for the given URL. So the count may not accurate"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Gets the Occurred time of the first item present in the audit log
    ''' for the given website and stores it in the variable inside Common
    ''' module that stores this entry
    ''' </summary>
    ''' <param name="web"></param>
    ''' <remarks></remarks>
    Public Sub GetAuditAvailableData(ByVal web As SPWeb)
        ' Queries the audit log of web.Audit with a query scoped to the web's site collection and
        ' stores the Occurred time of the first returned entry in Common.auditDataAvailableSince.
        ' With no entries, or on an error, the shared value keeps whatever it held before.
        Try
            Dim filterAuditQuery As SPAuditQuery = Nothing
            Dim auditEntryCollection As SPAuditEntryCollection = Nothing
            Dim audit As SPAudit = Nothing
            filterAuditQuery = New SPAuditQuery(web.Site)
            audit = web.Audit
            auditEntryCollection = audit.GetEntries(filterAuditQuery)
            If auditEntryCollection.Count > 0 Then
                Common.auditDataAvailableSince = auditEntryCollection(0).Occurred
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "GetAuditAvailableData()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' True for "Page Visits", "List Visits", "Site Usage Summary" and the page, site visitor, site
    ''' hit and list hit reports in their plain and monthly forms; other names give False.
    ''' </summary>
    Public Function isIISLogBasedReport(ByVal reportName As String) As Boolean
        Dim retValue As Boolean
        Try
            Select Case reportName
                Case "Page Visits", "List Visits", "Page Hits", "Page Hits - Monthly Usage"
                    retValue = True
                Case "Site Visitors", "Site Visitors - Monthly Usage"
                    retValue = True
                Case "Site Hits Summary", "Site Hits Summary - Monthly Usage"
                    retValue = True
                Case "List Hits", "List Hits - Monthly Usage"
                    retValue = True
                Case "Site Usage Summary"
                    retValue = True
                Case Else
                    retValue = False
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "isIISLogBasedReport()", ex.Message)
        End Try
        Return retValue
    End Function



    ''' <summary>
    ''' Reads the Components key under the IIS setup branch of the local machine's registry, opened
    ''' through OpenRemoteBaseKey with this machine's name, and returns True when its ODBCLogging
    ''' value exists and equals the integer 1. A missing key makes OpenSubKey return Nothing, the
    ''' next call throws, and the Catch logs and returns False, as happens when the permission check
    ''' fails.
    ''' </summary>
    Public Function checkODBCAndCustomLoggingEnabledOrNot() As Boolean
        Dim subKeyValue As String
        Dim canReadKey As Boolean
        Try
            Dim subKeyNames As New List(Of String)
            subKeyValue = "Software\Microsoft\InetStp\Components"
            canReadKey = CanReadRegistryKey(subKeyValue)
            If canReadKey = True Then
                ' Both keys are disposed by the Using statement, which also accepts a Nothing
                ' subkey.
                Using baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, System.Environment.MachineName), key As Microsoft.Win32.RegistryKey = baseKey.OpenSubKey(subKeyValue)
                    For Each subKeyName As String In key.GetValueNames
                        subKeyNames.Add(subKeyName)
                    Next
                    If subKeyNames.Contains("ODBCLogging") = True Then
                        ' Equals(1) compares with a boxed Integer, which matches a DWORD value but
                        ' not the same number stored as a string.
                        If key.GetValue("ODBCLogging").Equals(1) Then
                            Return True
                        End If
                    End If
                End Using
            End If
            Return False
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "checkODBCAndCustomLoggingEnabledOrNot()", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Demands code-access read permission for the given path and reports True if the demand
    ''' passes; a denied demand is logged and gives False. The check concerns the permission granted
    ''' to this code, not the access control list of the key itself.
    ''' </summary>
    Friend Function CanReadRegistryKey(ByVal subKeyValue As String) As Boolean
        Try
            Dim perm As New System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, subKeyValue)
            perm.Demand()
            Return True
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CommonFunctions.MODULE_NAME, "CanReadRegistryKey()", ex.Message)
            Return False
        End Try
    End Function
End Module
