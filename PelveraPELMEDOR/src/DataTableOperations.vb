' Sets up the SQL Server side of report collection: it creates a report database if it is missing,
' adds the shared bookkeeping tables, builds each report's data table from a column list, and
' empties tables before a new run. Column lists come from the collection methods
' (GetWebApplicationTablesCollection, GetSiteTablesCollection, CollectListData) as a Hashtable
' keyed by table name, and each value becomes the body of a CREATE TABLE statement. Usage-style
' reports also get helper tables whose names end in Common.TaskTableName. ClearRequestedTable
' deletes from those same suffixed names, so the suffix must hold the same value when tables are
' created and when they are cleared. CheckAndCreateDatabaseAndCommonTables is expected to run
' first, because the database-name overload of CreateRequestedDatabaseTable inserts into
' TaskDetailsTable.
Imports Pelvera.ReportServices
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports Microsoft.SharePoint
Imports System.Management
Imports System.Web.Configuration
Imports System.Security.Permissions
Imports Pelvera.Office.Application.Logging

Partial Public Class DataTableOperations

    Private termLevels As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Shared fields hold a single value per application domain, so every instance and every
    ''' concurrent task in the process reads and overwrites the same values.
    ''' </summary>
    Public Shared columCollectionCount As Integer = 0
    Public Shared oldColl As ArrayList = New ArrayList
    Public Shared termLevelMaximum As List(Of Integer) = New List(Of Integer)
    Public Shared taxonomyTermLevelCollection As List(Of Integer) = New List(Of Integer)
    Public Shared termTotals As List(Of Integer) = New List(Of Integer)
    Public Shared listItemMetadataFieldsCollection As String = ""
    Public Shared managedMetadataFieldsCollection As String = ""
#Region "Write the requested  data in temp tables"
    ''' <summary>
    ''' This method used to create a temptable 
    ''' </summary>
    ''' <param name="databaseName"></param>
    ''' <remarks></remarks>
    ''' 
#End Region

    ''' <summary>
    ''' Makes sure the database and the common tables exist, so it can safely be called again on
    ''' later runs. Every table is created only when a name lookup finds it missing. The connection
    ''' is opened here and closed in Finally. Errors are logged and not rethrown, so a caller cannot
    ''' tell whether any tables are missing afterwards.
    ''' </summary>
    Public Sub CheckAndCreateDatabaseAndCommonTables(ByVal databaseName As String, Optional ByVal isTempTask As Boolean = False, Optional ByVal taskName As String = "")
        Dim objCn As SqlConnection = Nothing
        Dim cmd As SqlCommand = New SqlCommand
        Dim isDatabaseCreated As Boolean = False
        Try
            ' The same isTempTask and taskName values go to the existence check, the create call
            ' and OpenConnection, so all three address the same database.
            If Not Data.DoesDatabaseExists(databaseName, isTempTask, taskName) Then
                Data.CreateDatabase(databaseName, isTempTask, taskName)
                ' AUTO_SHRINK is applied only to a database created in this call with no task
                ' name. With a non-empty taskName, a new database is created but isDatabaseCreated
                ' stays False, so the ALTER is skipped.
                If String.IsNullOrEmpty(taskName) Then
                    isDatabaseCreated = True
                End If
            End If

            objCn = Data.OpenConnection(databaseName, isTempTask, taskName, "CheckAndCreateTable-OpenCn")

            ' If the connection is Nothing or not open, no tables are created and no error is
            ' raised; the method simply returns.
            If objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open Then
                If isDatabaseCreated Then
                    Try
                        ' This has its own Try block, so a failed ALTER DATABASE is logged and
                        ' table creation still goes ahead.
                        Data.ExecuteQuery("ALTER DATABASE [" & databaseName & "] SET AUTO_SHRINK ON", objCn, "CheckAndCreateTable-AUTO_SHRINK ON")
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "CheckAndCreateTable()-AUTO_SHRINK ON", ex.Message, databaseName)
                    End Try
                End If

                ' One SqlCommand is reused for every CREATE below. Each block sets CommandText
                ' before its ExecuteNonQuery.
                cmd.Connection = objCn

                ' TaskDetailsTable has no task suffix and is shared by all tasks. The
                ' database-name overload of CreateRequestedDatabaseTable writes one row here per
                ' data table it creates.
                If Not Data.DoesTableExistsInDatabase(objCn, "TaskDetailsTable") Then
                    Try
                        'For Taskdetails table
                        cmd.CommandText = "CREATE TABLE TaskDetailsTable" & _
                        " ([TaskName] nVarchar(255)," & _
                        "[TableName] nvarchar(255)," & _
                        "[TaskTableName] nvarchar(255), " & _
                        "[ReportCategory] nVarchar(250), " & _
                        "[ReportName] nvarchar(250), " & _
                        "[Scope] nvarchar(255))"

                        ' Any failure creating TaskDetailsTable is swallowed with no log entry.
                        ' Failures for the tables below go to the outer Catch instead, which also
                        ' skips every table after the failing one.
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                End If
                'For UserPermissionError table
                If Not Data.DoesTableExistsInDatabase(objCn, "UserPermErrorTable" & Common.TaskTableName) Then
                    ' The table name carries the Common.TaskTableName suffix. ClearRequestedTable
                    ' deletes from exactly this name without checking that it exists.
                    cmd.CommandText = "CREATE TABLE UserPermErrorTable" & Common.TaskTableName & _
                    " ([Web Application] nVarchar(255), " & _
                    "[Web URL] nVarchar(2500), " & _
                    "[Resolution] nvarchar(2500))"

                    cmd.ExecuteNonQuery()
                End If
                'for Filter Table
                If Not Data.DoesTableExistsInDatabase(objCn, "FilterTable") Then
                    ' Holds filter rules per report category and report name as field, operator
                    ' and value text; Operator is limited to 25 characters.
                    cmd.CommandText = "CREATE TABLE FilterTable" & _
                                                    " ([Report Category] nVarchar(255), " & _
                                                    "[Report Name] nVarchar(255), " & _
                                                    "[Field Name] nVarchar(255), " & _
                                                    "[Operator] nVarchar(25), " & _
                                                    "[Value] nVarchar(255))"

                    cmd.ExecuteNonQuery()
                End If

                'Table is created in database to find the reports historically created. 
                'This will be used while running the Categorywise for historically created reports in OnDemand and Scheduler.
                If Not Data.DoesTableExistsInDatabase(objCn, "ReportCustomizeTable") Then
                    ' Stores report names with their field lists, which can run up to 2500
                    ' characters.
                    cmd.CommandText = "CREATE TABLE ReportCustomizeTable" & _
                                                    " ([Report Name] nVarchar(255), " & _
                                                    "[Field Name] nVarchar(2500))"

                    cmd.ExecuteNonQuery()
                End If
            End If
        Catch ex As Exception
            ' Logged under the database name. Nothing is rethrown, so the method returns normally
            ' after any failure.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "CheckAndCreateTable()", ex.Message, databaseName)
        Finally
            ' The connection is closed only when it is in the Open state.
            If objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open Then
                objCn.Close()
                objCn = Nothing
            End If
        End Try
    End Sub
    Public Shared tableURL As String = ""
    Public Shared tableView As String = ""
    Public Shared NewtableName As String = ""
#Region "Create the requested Data report data in Report Database"
    ''' <summary>
    ''' This method is used to create the data table in data base 
    ''' </summary>
    ''' <param name="objCn"></param>
    ''' <param name="reportName"></param>
    ''' <param name="reportCategory"></param>
    ''' <remarks></remarks>
#End Region

    ''' <summary>
    ''' Overload that works on a connection the caller owns and leaves open. The category picks
    ''' which collection of column lists to build, and tableName is looked up in it as given, with
    ''' no task suffix. Unlike the other overload, it writes no TaskDetailsTable row. An
    ''' unrecognised category leaves the Hashtable empty, so no data table is created.
    ''' </summary>
    Public Shared Sub CreateRequestedDatabaseTable(ByRef objCn As SqlConnection, ByVal reportName As String, ByVal reportCategory As String, ByVal tableName As String, Optional ByVal url As String = "", Optional ByVal view As String = "", Optional ByVal metadataFormat As String = "")
        Dim hashCollection As New Hashtable()
        Dim query As String = ""
        Try
            If objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open Then
                Select Case reportCategory
                    Case "Web Application", "WEBAPPLICATION"
                        hashCollection = New Hashtable()
                        ' Only ManagedMetadataTable needs the URL to build its column list; every
                        ' other web application table is built from an empty URL.
                        If String.Equals(tableName, "ManagedMetadataTable") Then
                            hashCollection = GetWebApplicationTablesCollection(url)
                        Else
                            hashCollection = GetWebApplicationTablesCollection("")
                        End If
                    Case "Site", "SITE"
                        hashCollection = New Hashtable()
                        hashCollection = GetSiteTablesCollection()
                    Case "List", "LIST"
                        hashCollection = New Hashtable()
                        ' ListMetadataCollectionTable takes its columns from the actual list at
                        ' url, using the given view and metadata format. With an empty url the
                        ' Hashtable stays empty, so the lookup below finds nothing and no table is
                        ' made.
                        If String.Equals(tableName, "ListMetadataCollectionTable") Then
                            If url <> "" Then
                                Dim list As SPList = GetListFromGivenURL(url)
                                hashCollection = CollectListData(list, url, view, metadataFormat, Common.GReportName)
                                ' GetListFromGivenURL leaves a found list's web and site open for this use.
                                If list IsNot Nothing Then
                                    list.ParentWeb.Dispose()
                                    list.ParentWeb.Site.Dispose()
                                End If
                            End If
                        Else
                            ' Every other list table gets its column list without a specific list
                            ' or URL.
                            hashCollection = CollectListData(Nothing, "", "", "", "")
                        End If
                End Select
                'Check the completeCollection, that has whole information about the report. Here it get using the report name, which is passed from the collect data page.
                If hashCollection.Contains(tableName) Then
                    'hashCollection is passed to get the collection of columnname and its datatype.
                    query = hashCollection.Item(tableName).ToString

                    ' A table that already exists is left untouched, and in that case its helper
                    ' tables are not created either.
                    If Not Data.DoesTableExistsInDatabase(objCn, tableName) Then
                        ' The Hashtable value is used verbatim as the column list. For example, a
                        ' value of "[Title] nvarchar(255)" gives CREATE TABLE tableName ([Title]
                        ' nvarchar(255)).
                        Data.ExecuteQuery("CREATE TABLE " & tableName & "  (" & query & ")", objCn, reportCategory & " tables Creation")
                        ' Report names are matched exactly and case-sensitively; any other name
                        ' gets only the data table.
                        If reportName = "Site Hits Summary" Or reportName = "Web Parts Utilization" Or reportName = "Site Usage Summary" Or reportName = "Page Hits" Or reportName = "List Hits" Or reportName = "Site Visitors" Or reportName = "Page Hits - Monthly Usage" Or reportName = "Site Hits Summary - Monthly Usage" Or reportName = "Site Visitors - Monthly Usage" Or reportName = "List Hits - Monthly Usage" Then
                            CreateTempraryTables(objCn, reportName, reportCategory)
                        End If
                    End If
                Else
                    ' When the data table has no entry in the collection, only the four monthly
                    ' usage reports still get their helper tables.
                    If reportName = "Page Hits - Monthly Usage" Or reportName = "Site Hits Summary - Monthly Usage" Or reportName = "Site Visitors - Monthly Usage" Or reportName = "List Hits - Monthly Usage" Then
                        CreateTempraryTables(objCn, reportName, reportCategory)
                    End If
                End If

            End If
        Catch ex As Exception
            ' The log entry records both the table name and the column list so the failing CREATE
            ' statement can be rebuilt.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "CreateRequestedDatabaseTable()", ex.Message, "tableName:" & tableName, "Query: " & query)
        Finally
            tableName = ""
            query = ""
            hashCollection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Creates the helper tables that usage reports fill before their final table. Every name ends
    ''' in Common.TaskTableName and is created only if missing. The existence check looks only at
    ''' the name, so whichever report creates UsageHitsTable first under a suffix fixes its columns:
    ''' seven for the non-monthly reports, four for the monthly ones. ClearRequestedTable empties
    ''' the same sets, keyed by data table name.
    ''' </summary>
    Private Shared Sub CreateTempraryTables(ByRef objCn As SqlConnection, ByVal reportName As String, ByVal reportCategory As String)
        Dim tableColumns As String = ""
        Try

            If reportName = "Site Hits Summary" Then
                If Not Data.DoesTableExistsInDatabase(objCn, "SiteUsageTempTable" & Common.TaskTableName) Then
                    ' Site Hits Summary is the only report that needs SiteUsageTempTable, and it
                    ' also creates the three tables shared with Site Usage Summary and Site
                    ' Visitors.
                    tableColumns = "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Total Hits] Int, [Last 31 day hits] Int, [Recent Day] DateTime, [Recent Day Hits] Int"
                    Data.ExecuteQuery("CREATE TABLE SiteUsageTempTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
                If Not Data.DoesTableExistsInDatabase(objCn, "UsageHitsTable" & Common.TaskTableName) Then
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer, [Last31DayHits] integer, [GetMethodCount] integer"
                    Data.ExecuteQuery("CREATE TABLE UsageHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
                If Not Data.DoesTableExistsInDatabase(objCn, "UsersTotalHitsTable" & Common.TaskTableName) Then
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer, [GetMethodCount] integer"
                    Data.ExecuteQuery("CREATE TABLE UsersTotalHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
                If Not Data.DoesTableExistsInDatabase(objCn, "ListOfURL" & Common.TaskTableName) Then
                    ' The identity column numbers rows from 1 in steps of 1, in insertion order.
                    tableColumns = "[id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)"
                    Data.ExecuteQuery("CREATE TABLE ListOfURL" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
            ElseIf reportName = "Web Parts Utilization" Then
                If Not Data.DoesTableExistsInDatabase(objCn, "WebPagesTable" & Common.TaskTableName) Then
                    ' Web Parts Utilization creates its own pair of tables for pages and web parts
                    ' and does not use the hit-count tables.
                    tableColumns = "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Web Page Title] Varchar(255), [Web Page URL] nVarchar(2500), [Author] Varchar(255), [Created On] DateTime, [Last Modified] DateTime, [Page Size (in KB)] Float, [Total Size (in KB)] Float, [Web Part Title] nVarchar(2500)"
                    Data.ExecuteQuery("CREATE TABLE WebPagesTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If

                If Not Data.DoesTableExistsInDatabase(objCn, "WebPartsTable" & Common.TaskTableName) Then
                    tableColumns = "[Web URL] nVarchar(2500), [Web Title] Varchar(255), [Web Part Title] Varchar(255), [Web Part Name] Varchar(255), [Parent Folder] nVarchar(2500), [Author] Varchar(255), [Created Date] DateTime, [Last Modified By] Varchar(255), [Last Modified Date] DateTime, [Size (in KB)] Float"
                    Data.ExecuteQuery("CREATE TABLE WebPartsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
            ElseIf (reportName = "Site Usage Summary" Or reportName = "Site Visitors") Then
                If Not Data.DoesTableExistsInDatabase(objCn, "UsageHitsTable" & Common.TaskTableName) Then
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer, [Last31DayHits] integer, [GetMethodCount] integer"
                    Data.ExecuteQuery("CREATE TABLE UsageHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If

                If Not Data.DoesTableExistsInDatabase(objCn, "UsersTotalHitsTable" & Common.TaskTableName) Then
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer, [GetMethodCount] integer"
                    Data.ExecuteQuery("CREATE TABLE UsersTotalHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
                If Not Data.DoesTableExistsInDatabase(objCn, "ListOfURL" & Common.TaskTableName) Then
                    tableColumns = "[id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)"
                    Data.ExecuteQuery("CREATE TABLE ListOfURL" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
            ElseIf reportName = "Page Hits" Then
                If Not Data.DoesTableExistsInDatabase(objCn, "UsageHitsTable" & Common.TaskTableName) Then
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer, [Last31DayHits] integer, [GetMethodCount] integer"
                    Data.ExecuteQuery("CREATE TABLE UsageHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If

                If Not Data.DoesTableExistsInDatabase(objCn, "ListOfURL" & Common.TaskTableName) Then
                    tableColumns = "[id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)"
                    Data.ExecuteQuery("CREATE TABLE ListOfURL" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
            ElseIf reportName = "List Hits" Then
                If Not Data.DoesTableExistsInDatabase(objCn, "UsageHitsTable" & Common.TaskTableName) Then
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer, [Last31DayHits] integer, [GetMethodCount] integer"
                    Data.ExecuteQuery("CREATE TABLE UsageHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
                If Not Data.DoesTableExistsInDatabase(objCn, "ListOfURL" & Common.TaskTableName) Then
                    tableColumns = "[id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)"
                    Data.ExecuteQuery("CREATE TABLE ListOfURL" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If

            ElseIf (reportName = "Page Hits - Monthly Usage" Or reportName = "Site Hits Summary - Monthly Usage" Or reportName = "Site Visitors - Monthly Usage" Or reportName = "List Hits - Monthly Usage") Then
                If Not Data.DoesTableExistsInDatabase(objCn, "UsageHitsTable" & Common.TaskTableName) Then
                    ' Monthly usage keeps only per-day rows (URL, user, date, hits), without the
                    ' running totals that the non-monthly UsageHitsTable has.
                    tableColumns = "[URL] nVarchar(255),[UserName] nvarchar(255),[RecentDate] datetime,[RecentDayHits] Integer"
                    Data.ExecuteQuery("CREATE TABLE UsageHitsTable" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If
                If Not Data.DoesTableExistsInDatabase(objCn, "ListOfURL" & Common.TaskTableName) Then
                    tableColumns = "[id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500)"
                    Data.ExecuteQuery("CREATE TABLE ListOfURL" & Common.TaskTableName & " (" & tableColumns & ")", objCn, reportCategory & " tables Creation")
                End If

            End If
        Catch ex As Exception
            ' An error stops creation of any remaining helper tables for this report. The log
            ' records the column list of the table that was being attempted.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "CreateTempraryTables()", ex.Message, "Query: " & tableColumns)
            tableColumns = ""
        End Try
    End Sub
    ''' <summary>
    ''' Overload that opens and closes its own connection. It derives the table name with
    ''' GetTableName and appends the TaskTablename argument, so each task can have its own copy. A
    ''' new table is recorded in TaskDetailsTable, then the report's helper tables are created. If
    ''' the insert fails, for example because TaskDetailsTable does not exist yet, the error is
    ''' logged and the helper tables are skipped even though the data table now exists.
    ''' </summary>
    Public Shared Sub CreateRequestedDatabaseTable(ByVal databaseName As String, ByVal reportName As String, ByVal reportCategory As String, Optional ByVal isTempTask As Boolean = False, Optional ByVal taskName As String = "", Optional ByVal TaskTablename As String = "", Optional ByVal url As String = "", Optional ByVal view As String = "", Optional ByVal metadataFormat As String = "")
        Dim hashCollection As New Hashtable()
        Dim objCn As SqlConnection = Nothing
        Dim query As String = ""
        Dim tableName As String = ""
        Try
            'Modified for Task name - 03-03-2010
            objCn = Data.OpenConnection(databaseName, isTempTask, taskName, "CreateRequestedDatabaseTable-OpenCn")

            If objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open Then
                Select Case reportCategory
                    Case "Web Application", "WEBAPPLICATION"
                        hashCollection = New Hashtable()
                        'For Managed Metadata
                        If String.Equals(reportName, "Managed Metadata Collection") Then
                            ' Only the Managed Metadata Collection report builds its column lists
                            ' from the URL.
                            hashCollection = GetWebApplicationTablesCollection(url)
                        Else
                            hashCollection = GetWebApplicationTablesCollection("")
                        End If

                    Case "Site", "SITE"
                        hashCollection = New Hashtable()
                        hashCollection = GetSiteTablesCollection()
                    Case "List", "LIST"
                        ' For List Item Metadata with a non-empty url the Hashtable is left empty,
                        ' so the lookup below fails and this overload creates no table.
                        hashCollection = New Hashtable()
                        'For Managed Metadata
                        If String.Equals(reportName, "List Item Metadata") And url <> "" Then

                        Else
                            hashCollection = CollectListData(Nothing, "", "", "", "")
                        End If
                End Select
                'sp2013
                tableName = CStr(GetTableName(reportCategory, reportName))
                If hashCollection.Contains(tableName) Then
                    query = hashCollection.Item(tableName).ToString()
                    ' An empty column list is skipped rather than producing an invalid CREATE
                    ' TABLE.
                    If query <> "" Then
                        ' Existence is checked on the suffixed name. For example, a base name of
                        ' SiteHitsSummaryTable with an empty TaskTablename checks and creates
                        ' SiteHitsSummaryTable itself.
                        If Not Data.DoesTableExistsInDatabase(objCn, tableName & TaskTablename) Then
                            Data.ExecuteQuery("CREATE TABLE " & tableName & TaskTablename & "  (" & query & ")", objCn, reportCategory & " tables Creation")

                            ' The row is written with parameters, so task and report names
                            ' containing quotes are stored unchanged; Scope is always stored as an
                            ' empty string.
                            Dim insertQuery As String = "INSERT INTO TaskDetailsTable (TaskName,TableName,TaskTableName,ReportCategory,ReportName,Scope) VALUES (@pTaskName,@pTableName,@pTaskTableName,@pReportCategory,@pReportName,@pScope)"

                            Using command As New SqlCommand(insertQuery, objCn)
                                With command.Parameters
                                    .Add("@pTaskName", SqlDbType.VarChar).Value = taskName
                                    .Add("@pTableName", SqlDbType.VarChar).Value = tableName
                                    .Add("@pTaskTableName", SqlDbType.VarChar).Value = TaskTablename
                                    .Add("@pReportCategory", SqlDbType.VarChar).Value = reportCategory
                                    .Add("@pReportName", SqlDbType.VarChar).Value = reportName
                                    .Add("@pScope", SqlDbType.VarChar).Value = ""
                                End With
                                command.ExecuteNonQuery()
                            End Using
                            ' The helper tables are named with Common.TaskTableName, not with the
                            ' TaskTablename argument used for the data table. This code does not
                            ' tie the two suffixes together.
                            If reportName = "Site Hits Summary" Or reportName = "Web Parts Utilization" Or reportName = "Site Usage Summary" Or reportName = "Page Hits" Or reportName = "List Hits" Or reportName = "Site Visitors" Or reportName = "Page Hits - Monthly Usage" Or reportName = "Site Hits Summary - Monthly Usage" Or reportName = "Site Visitors - Monthly Usage" Or reportName = "List Hits - Monthly Usage" Then
                                CreateTempraryTables(objCn, reportName, reportCategory)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "CreateRequestedDatabaseTable()", ex.Message, "tableName:" & tableName, "Query: " & query)
        Finally
            tableName = ""
            query = ""
            hashCollection = Nothing
            ' The connection is closed here, whether the method succeeded or failed.
            If objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open Then
                objCn.Close()
                objCn = Nothing
            End If
        End Try
    End Sub

#Region "This method used to clear the requested table records"
    ''' <summary>
    ''' This method used to clear table records
    ''' </summary>
    ''' <remarks></remarks>
#End Region
    ''' <summary>
    ''' Empties a report table and the tables that go with it, using DELETE statements that keep the
    ''' table structure. It returns True when the connection is Nothing and True after clearing. It
    ''' returns False only when a connection exists but is not open. There is no Try block here, so
    ''' any exception that escapes Data.ExecuteQuery reaches the caller.
    ''' </summary>
    Public Shared Function ClearRequestedTable(ByRef objcn As SqlConnection, ByVal tableName As String) As Boolean

        Dim result As Boolean
        If objcn Is Nothing Then Return True

        ' VB's And does not short-circuit, so objcn.State is always evaluated. The Nothing check
        ' just above guarantees that this evaluation cannot fail.
        If Not objcn Is Nothing And objcn.State = ConnectionState.Open Then
            ' The report table name is used exactly as passed, with no task suffix. The helper
            ' tables below do get Common.TaskTableName appended.
            Data.ExecuteQuery("Delete From " & tableName, objcn)

            ' This table is cleared on every call and is assumed to exist, because
            ' CheckAndCreateDatabaseAndCommonTables creates it. UserErrorDescriptionTable, by
            ' contrast, is cleared only after an existence check.
            Data.ExecuteQuery("DELETE FROM UserPermErrorTable" & Common.TaskTableName, objcn, "ClearFilterTable()")
            If Data.DoesTableExistsInDatabase(objcn, "UserErrorDescriptionTable" & Common.TaskTableName) Then
                Data.ExecuteQuery("Delete from UserErrorDescriptionTable" & Common.TaskTableName, objcn, "CollectListReportData()-Delete UserErrorDescriptionTable records")
            End If
            ' This branch is keyed by data table name and matches the report-name branches of
            ' CreateTempraryTables. For example, SiteHitsSummaryTable clears the four tables
            ' created for Site Hits Summary.
            If tableName = "SiteHitsSummaryTable" Then
                Data.ExecuteQuery("Delete From SiteUsageTempTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From UsageHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From UsersTotalHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From ListOfURL" & Common.TaskTableName, objcn)
            ElseIf tableName = "WebPartsUtilizationTable" Then
                Data.ExecuteQuery("Delete From WebPagesTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From WebPartsTable" & Common.TaskTableName, objcn)
            ElseIf (tableName = "SiteUsageTable" Or tableName = "SiteVisitorsTable") Then
                Data.ExecuteQuery("Delete From UsageHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From UsersTotalHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From ListOfURL" & Common.TaskTableName, objcn)
            ElseIf tableName = "PageHitsTable" Then
                Data.ExecuteQuery("Delete From UsageHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From ListOfURL" & Common.TaskTableName, objcn)
            ElseIf tableName = "ListHitsTable" Then
                ' For List Hits UsageHitsTable and ListOfURL are cleared.
                Data.ExecuteQuery("Delete From UsageHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From ListOfURL" & Common.TaskTableName, objcn)
            ElseIf (tableName = "PageHitsMonthlyUsage" Or tableName = "SiteHitsSummaryMonthlyUsage" Or tableName = "SiteVisitorsMonthlyUsage" Or tableName = "ListHitsMonthlyUsage") Then
                Data.ExecuteQuery("Delete From UsageHitsTable" & Common.TaskTableName, objcn)
                Data.ExecuteQuery("Delete From ListOfURL" & Common.TaskTableName, objcn)
            End If
            ' This is reached only on the open-connection path; otherwise result keeps its default
            ' of False.
            result = True
        End If

        Return result
    End Function
End Class
