' Provides shared helpers for SQL Server access, a few SharePoint change-log queries, and cleanup
' of a task's history folder. OpenConnection is the hub: it reads the server name, authentication
' mode and user name from a settings XML file, builds a connection string, and returns the
' connection or Nothing. CreateDatabase, DeleteDB, DoesDatabaseExists and
' GetAllApplicationDatabases open and close their own connections through it. ExecuteQuery,
' OpenQuery, ExecuteScalar, DoesTableExistsInDatabase and DeleteSQLTablesForTheGivenPattern work
' on a connection the caller has opened and still owns. Failures are written to the error log and
' show up as False, Nothing or an empty table rather than as exceptions.
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions
Imports System.IO
Imports System.Data.SqlClient
Imports Pelvera.Office.Application
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Xml.XPath
Imports System.Xml
Imports System.Net
Imports Pelvera.Office.Application.Logging

''' <summary>
''' Every member is Shared except Zap and the two instance fields, so only Zap needs an instance of
''' Data.
''' </summary>
Public Class Data

    Public Shared gPassword As String = ""
    Public Shared ReportGroupByField As String = ""
    Dim cnMasterDBChanged As Boolean = False
    Dim failure_OutOfMasterDBSpace As String = ""
    ''' <summary>
    ''' Returns True only when the CREATE statement ran without an exception on a connection to
    ''' master. That connection is opened with the same temp-task settings the caller passes.
    ''' </summary>
    Public Shared Function CreateDatabase(ByVal databaseName As String, Optional ByVal isTempTASK As Boolean = False, Optional ByVal taskname As String = "") As Boolean

        CreateDatabase = False
        Dim cm As SqlCommand = New SqlCommand
        Dim cn As SqlConnection = Nothing
        Dim query As String = ""
        Try
            ' Long names are cut to their first 122 characters, so a 130-character name loses its
            ' last 8 characters before it is checked for special characters.
            If databaseName.Length > 122 Then
                databaseName = databaseName.Substring(0, 122)
            End If
            Common.CheckOrReplaceSpecialCharacters(databaseName, True)

            cn = OpenConnection("master", isTempTASK, taskname, "CreateDatabase-OpenCn-master")
            query = "CREATE DATABASE [" & databaseName & "] ON PRIMARY " &
                  "(NAME = " & databaseName & ", " &
                  "FILENAME = 'G:\Program Files\Microsoft SQL Server\" &
                  "MSSQL.1\MSSQL\DATA\" & databaseName & ".mdf ', " &
                  "SIZE = 2MB, MAXSIZE = 10MB, FILEGROWTH = 10%) " &
                  "LOG ON (NAME = " & databaseName & "_Log, " &
                  "FILENAME = 'G:\Program Files\Microsoft SQL Server\" &
                  "MSSQL.1\MSSQL\DATA\" & databaseName & "_Log.ldf ', " &
                  "SIZE = 1MB, MAXSIZE = 5MB, FILEGROWTH = 10%)"
            If Not cn Is Nothing AndAlso cn.State = ConnectionState.Open Then
                cm.Connection = cn
                ' Doubling each "]" keeps the whole name inside the bracketed identifier, so the
                ' name a]b is sent as [a]]b].
                cm.CommandText = "Create Database [" & Replace(databaseName, "]", "]]") & "]"
                cm.ExecuteNonQuery()
                CreateDatabase = True
            End If
        Catch ex As Exception
            CreateDatabase = False
            ' CommandText is logged as context and is still empty when the failure happened before
            ' the command was built, for example while opening the connection.
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "CreateDatabase()", ex.Message, cm.CommandText)
        Finally
            cm = Nothing
            ' The connection is closed only if it reached the Open state, so a connection that
            ' failed to open is left to the garbage collector.
            If Not cn Is Nothing AndAlso cn.State = ConnectionState.Open Then
                cn.Close()
                cn = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' The connection is opened to the database being dropped. The batch therefore switches to
    ''' master first, because SQL Server refuses to drop a database that the current session is
    ''' using. Returns True only when that batch ran. When the database is missing, OpenConnection
    ''' fails, the connection is not open, and False is returned with nothing executed.
    ''' </summary>
    Public Shared Function DeleteDB(ByVal databaseName As String, Optional ByVal isTempTASK As Boolean = False, Optional ByVal taskname As String = "") As Boolean
        Dim cm As SqlCommand = New SqlCommand
        DeleteDB = False
        Dim cn As SqlConnection = Nothing
        Try
            cn = OpenConnection(databaseName, isTempTASK, taskname)
            If Not cn Is Nothing AndAlso cn.State = ConnectionState.Open Then
                cm.Connection = cn
                cm.CommandText = "Use master " + "Drop Database [" + Replace(databaseName, "]", "]]") + "]"
                cm.ExecuteNonQuery()
                DeleteDB = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule", "DeleteDB()", ex.Message)
        Finally
            cm = Nothing
            If Not cn Is Nothing Then
                cn.Close()
            End If
            cn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the settings file is missing, when it has no rows, when the
    ''' authentication mode is neither of the two accepted strings, or when no stored profile
    ''' exists. If Open itself throws, the exception is logged and the unopened connection object is
    ''' returned. Callers must therefore check State, not just Nothing. callingFunction is used only
    ''' to label the log entry.
    ''' </summary>
    Public Shared Function OpenConnection(ByVal databaseName As String, Optional ByVal isTempTASK As Boolean = False, Optional ByVal taskname As String = "", Optional ByVal callingFunction As String = "") As SqlConnection
        Dim dsParameters As New DataSet()
        Dim cn As SqlConnection
        Dim cm As SqlCommand = Nothing
        Dim dtParameters As DataTable = New DataTable("ServerParameters")
        Dim uName As String = ""
        Dim phrase As String = ""
        Dim sName As String = ""
        Dim authenticationMode As String = ""
        Dim XmlPath As String
        cn = Nothing
        cm = New SqlCommand
        Try
            ' The ServerParameters table and its three columns are defined before ReadXml, so the
            ' file's rows load into known columns that can be read by name below.
            dtParameters.Columns.Add("Server Name")
            dtParameters.Columns.Add("Authentication Mode")
            dtParameters.Columns.Add("Username")
            dsParameters.Tables.Add(dtParameters)
            ' A temp task reads its own per-task run-now settings file, and every other call reads
            ' the shared server settings file. A temp task with an empty task name reads no file,
            ' keeps the empty table, and so gets no connection.
            If isTempTASK Then
                If taskname <> "" Then
                    XmlPath = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "SharePoint Farm Reporter-" & taskname & "-RUNNOW.xml"
                    If File.Exists(XmlPath) Then
                        dsParameters.ReadXml(XmlPath)
                        dtParameters = dsParameters.Tables("ServerParameters")
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & XmlPath & " is not available and Database connection cannot be established.")
                    End If
                End If
            Else
                XmlPath = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ServerSettings.xml"
                If File.Exists(XmlPath) Then
                    dsParameters.ReadXml(XmlPath)
                    dtParameters = dsParameters.Tables("ServerParameters")
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & XmlPath & " is not available and Database connection cannot be established.")
                End If
            End If
            ' Only the first settings row is used, and any further rows are ignored.
            If (Not dtParameters Is Nothing AndAlso dtParameters.Rows.Count > 0) Then
                sName = CType(dtParameters.Rows(0)("Server Name"), String)
                authenticationMode = CType(dtParameters.Rows(0)("Authentication Mode"), String)
                uName = CType(dtParameters.Rows(0)("Username"), String)
                ' The mode is compared as an exact, case-sensitive string. A value such as "sql
                ' authentication" matches neither branch and leaves cn as Nothing.
                If authenticationMode = "SQL Authentication" Then
                    ' For SQL authentication the settings file holds only a user name. The actual
                    ' user name and password come from the stored profile under that name, and a
                    ' missing profile is logged and yields Nothing.
                    If ProfileManagerClass.IsProfileExists(uName) Then
                        Dim networkCredential As NetworkCredential = CType(ProfileManagerClass.GetNetworkCredential(uName), NetworkCredential)
                        Dim userName As String = networkCredential.UserName
                        Dim password As String = networkCredential.Password
                        cn = New SqlClient.SqlConnection("Data Source=" & sName & ";Initial catalog=" & databaseName & ";uid=" & userName & ";pwd=" & password)
                        cn.Open()
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "Stored profile for the username '" & uName & "' not available.")
                    End If
                ElseIf authenticationMode = "Windows Authentication" Then
                    cn = New SqlClient.SqlConnection("Data Source=" & sName & ";Initial catalog=" & databaseName & ";Integrated Security=True")
                    cn.Open()
                End If

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", ex.Message, "Calling Function-" & callingFunction)
        End Try

        Return cn
    End Function
    ''' <summary>
    ''' Always targets the local named instance bdc with Windows integrated security. Because cn
    ''' starts as a new empty connection, a failure returns a connection that is not open rather
    ''' than Nothing, so callers must check State.
    ''' </summary>
    Public Shared Function OpenLocalBdcConnection(ByVal databaseName As String) As SqlConnection
        Dim cm As SqlCommand = New SqlCommand
        Dim cn As New SqlConnection
        Try
            cn = New SqlClient.SqlConnection("Data Source=localhost\bdc;Initial catalog=" & databaseName & ";Integrated Security=true")
            cn.Open()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection66()", ex.Message)
        End Try
        Return cn
    End Function
    ''' <summary>
    ''' Runs a statement that returns no rows on the caller's open connection. Returns True only
    ''' when it ran, and False both when the connection is not open and when execution fails. The
    ''' connection is neither changed nor closed, so it remains the caller's to close.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal query As String, ByRef objcn As SqlConnection, Optional ByVal callingFunction As String = "") As Boolean
        ExecuteQuery = False
        Dim cm As SqlCommand = New SqlCommand
        Try
            If Not objcn Is Nothing AndAlso objcn.State = ConnectionState.Open Then
                cm.CommandText = query
                cm.Connection = objcn

                cm.ExecuteNonQuery()

                ExecuteQuery = True
                cm.CommandText = ""
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "ExecuteQuery()", ex.Message & "-" & query, "Calling Function-" & callingFunction)
        Finally
            If Not cm Is Nothing Then
                cm.Dispose()
                cm = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Always returns a DataTable, which stays empty when the connection is not open. Success is
    ''' set to True on a completed fill and to False on an exception. When the connection is not
    ''' open it is left as the caller passed it.
    ''' </summary>
    Public Shared Function OpenQuery(ByVal query As String, ByRef objCn As SqlConnection, Optional ByVal callingFunction As String = "", Optional ByRef Success As Boolean = False) As DataTable
        Dim da As SqlDataAdapter = Nothing
        Dim dt As New DataTable
        Try
            If Not objCn Is Nothing AndAlso objCn.State = ConnectionState.Open Then
                da = New SqlDataAdapter(query, objCn)
                da.Fill(dt)
                Success = True
            End If
        Catch ex As Exception
            Success = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenQuery()", ex.Message & " - " & query, "Calling Function-" & callingFunction)
        Finally
            If Not da Is Nothing Then
                da.Dispose()
                da = Nothing
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the first column of the first result row as an Object. Following ADO.NET, that is
    ''' Nothing when there are no rows and DBNull.Value when the cell is NULL. It is also Nothing
    ''' when the connection is not open or the query fails, so callers cannot tell these cases apart
    ''' from the return value alone.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal query As String, ByRef objcn As SqlConnection, Optional ByVal callingFunction As String = "") As Object
        Dim result As Object = Nothing
        Dim cm As SqlCommand = New SqlCommand
        Try
            If Not objcn Is Nothing AndAlso objcn.State = ConnectionState.Open Then
                cm.CommandText = query
                cm.Connection = objcn
                result = cm.ExecuteScalar()
                cm.CommandText = ""
            End If
        Catch e As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "ExecuteScalar()", e.Message & "-" & query, "Calling Function-" & callingFunction)
        Finally
            If Not cm Is Nothing Then
                cm.Dispose()
                cm = Nothing
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Locates one task run's folder under TaskHistory, named by task name and start time, and
    ''' reads the first row of its TaskHistory.xml. It then deletes that whole folder. Returns True
    ''' once the history row has been read, whatever happens to the deletion.
    ''' </summary>
    Public Function Zap(ByVal startTime As String, ByVal endTime As String, Optional ByVal taskName As String = "", Optional ByVal isTaskStatusRelated As Boolean = False) As Boolean
        Dim schedule_DayMonthTEXTTime As String = ""
        Dim schedule_DatabaseName As String = ""
        Dim schedule_WebsiteUrl As String = ""
        Zap = False
        Dim historyRow As System.Data.DataRow = Nothing
        Dim taskhistoryXMLFileName As String = ""
        Dim folderPath As String = ""
        Try
            Using ds As New DataSet()
                ' The start time is formatted as "yyyy-MM-dd HH.mm.ss", with dots in the time part
                ' because colons are not allowed in Windows folder names. For example, a run at
                ' 14:05:09 maps to a folder whose name ends in "14.05.09".
                folderPath = IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" & taskName & "\" & Common.FormatDateTime(startTime).ToString("yyyy-MM-dd HH.mm.ss"))
                taskhistoryXMLFileName = IO.Path.Combine(folderPath, "TaskHistory.xml")
                If System.IO.File.Exists(taskhistoryXMLFileName) Then
                    Dim dt As DataTable
                    dt = New DataTable("TaskHistory")
                    ds.Tables.Add(dt)
                    ' The TaskHistory columns are defined before ReadXml, so the file loads into
                    ' that schema instead of one inferred from the XML.
                    DataTableOperations.GetTasksHistoryFields(dt)
                    ds.ReadXml(taskhistoryXMLFileName)
                    dt = ds.Tables("TaskHistory")
                    If Not dt Is Nothing Then
                        ' Only the first row is read. A file without rows makes Rows(0) throw, and
                        ' the outer Catch logs it, so the folder below is not deleted in that
                        ' case.
                        historyRow = dt.Rows(0)
                        If (IsDBNull(historyRow("Database Name")) = False) Then
                            schedule_DatabaseName = historyRow.Item("Database Name")
                        End If
                        historyRow = Nothing
                        Zap = True
                        dt.Dispose()
                        dt = Nothing
                    End If
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "Zap()", "TaskHistory.xml file is not available.")
                End If
                ' The folder is deleted recursively even when the history file was missing. A
                ' failed delete has its own Catch, so it is logged with the path and does not
                ' change the result.
                If System.IO.Directory.Exists(folderPath) Then
                    Try
                        If System.IO.Directory.Exists(folderPath) Then
                            System.IO.Directory.Delete(folderPath, True)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "Zap()" & "-Delete Task instance folder", ex.Message & "-" & folderPath)
                    End Try

                End If

            End Using
        Catch ex As System.Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "Zap()", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns a value into a T-SQL string literal by wrapping it in single quotes and doubling any
    ''' embedded quote, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Shared Function Quotes(ByVal data As Object) As String
        Quotes = "'" & Replace(data, "'", "''") & "'"
    End Function
    ''' <summary>
    ''' Looks up the name in sys.tables on the caller's open connection. It compares the first
    ''' column, which is the table name, case-insensitively through UCase. Returns False when the
    ''' connection is not open or the query fails. The reader and command are released, but the
    ''' connection stays open for the caller.
    ''' </summary>
    Public Shared Function DoesTableExistsInDatabase(ByRef connection As SqlClient.SqlConnection, ByVal tableName As String, Optional ByVal callingFunction As String = "") As Boolean
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        DoesTableExistsInDatabase = False
        Try
            If Not connection Is Nothing AndAlso connection.State = ConnectionState.Open Then
                cmd = New SqlClient.SqlCommand
                cmd.CommandText = "SELECT * FROM SYS.TABLES where name=" & Quotes(tableName)
                cmd.Connection = connection
                dr = cmd.ExecuteReader
                If Not dr Is Nothing Then
                    Dim TName As String = ""
                    While dr.Read
                        TName = dr.Item(0).ToString
                        If UCase(TName) = UCase(tableName) Then
                            DoesTableExistsInDatabase = True
                            Exit While
                        Else
                            TName = ""
                        End If
                    End While
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "DoesTableExistsInDatabase()", ex.Message, "CallingFunction: " + callingFunction)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr = Nothing
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection to master using the same settings rules as OpenConnection and
    ''' checks sys.databases for the name case-insensitively. It closes and disposes that connection
    ''' in every case. False covers both "not found" and "could not connect".
    ''' </summary>
    Public Shared Function DoesDatabaseExists(ByVal databaseName As String, Optional ByVal isTempTASK As Boolean = False, Optional ByVal taskname As String = "") As Boolean
        Dim cm As SqlCommand
        Dim cn As SqlConnection = Nothing
        Dim dr As SqlDataReader = Nothing
        DoesDatabaseExists = False
        Try
            cn = OpenConnection("master", isTempTASK, taskname, "DoesDatabaseExists-OpenCn")

            If Not cn Is Nothing AndAlso cn.State = ConnectionState.Open Then
                cm = New SqlCommand("SELECT NAME from SYS.DATABASES where Name=" & Quotes(databaseName), cn)
                dr = cm.ExecuteReader
                If Not dr Is Nothing Then
                    Dim DBName As String = ""

                    While dr.Read
                        DBName = dr.Item(0).ToString
                        If UCase(DBName) = UCase(databaseName) Then
                            DoesDatabaseExists = True
                            Exit While
                        Else
                            DBName = ""
                        End If
                    End While
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "DoesDatabaseExists()", ex.Message)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr = Nothing
            End If
            If Not cn Is Nothing Then
                cn.Close()
                cn.Dispose()
                cn = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Lists the name and creation date of every database whose name starts with the fixed prefix
    ''' in the query, since the LIKE pattern ends in %. It uses the default server settings. Returns
    ''' an empty table when no connection could be opened.
    ''' </summary>
    Public Shared Function GetAllApplicationDatabases() As DataTable
        Dim result As Boolean = False
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim dt As New DataTable
        Dim failure_ClearedmasterDB As String = ""
        Try
            cn = OpenConnection("master")
            If Not cn Is Nothing AndAlso cn.State = ConnectionState.Open Then
                Dim Query As String = "SELECT [name],[create_date] from SYS.DATABASES where name like 'SharePointFarmReporterData%'"
                dt = OpenQuery(Query, cn)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanUpProcessView", "DeleteAllApplicationDatabases()", ex.Message)
        Finally
            If Not cn Is Nothing Then
                cn.Dispose()
                cn.Close()
                cn = Nothing
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' tableNamePattern is a LIKE pattern, so % and _ act as wildcards, and "Report%" would match
    ''' every table whose name starts with Report. All matching names are collected and the reader
    ''' is closed before any DROP runs. A connection cannot run another command while a data reader
    ''' is still open on it.
    ''' </summary>
    Public Shared Sub DeleteSQLTablesForTheGivenPattern(ByRef connection As SqlClient.SqlConnection, ByVal tableNamePattern As String, Optional ByVal CallingFunction As String = "")
        Dim cmd As SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim DoesTableExists As Boolean = False
        Dim tableNames As ArrayList = New ArrayList
        Try
            If Not connection Is Nothing AndAlso connection.State = ConnectionState.Open Then
                cmd = New SqlClient.SqlCommand
                cmd.CommandText = "SELECT * FROM SYS.TABLES where name like " & Quotes(tableNamePattern)
                cmd.Connection = connection
                dr = cmd.ExecuteReader
                If Not dr Is Nothing Then
                    Dim TName As String = ""
                    While dr.Read
                        TName = dr.Item(0).ToString
                        tableNames.Add(TName)
                        TName = ""
                    End While
                    If Not dr Is Nothing Then
                        dr.Close()
                        dr = Nothing
                    End If
                    For Each tbl As String In tableNames
                        ' Each table is dropped through ExecuteQuery. One failed drop is logged
                        ' there and does not stop the remaining drops.
                        ExecuteQuery("Drop table" & " [" & Replace(tbl, "]", "]]") & "]", connection, "DeleteSQLTablesForTheGivenPattern()")
                    Next
                    tableNames = Nothing
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "DeleteSQLTablesForTheGivenPattern()", ex.Message, CallingFunction)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' With On Error GoTo L0 and Resume Next at L0, a failing statement is logged and execution
    ''' continues with the statement after it. The function therefore still returns, giving
    ''' DateTime.MinValue when no time was found. It finds the job-change-log-expiration timer job's
    ''' Id in the web application and reads that object's Properties XML from the Objects table. It
    ''' then takes m_LastUpdatedTime from that XML.
    ''' </summary>
    Public Shared Function GetLastUpdateTimeOfChangeLogJobFromSPConfigDb(ByVal webUrl As String, ByVal taskName As String, ByVal isTempTask As Boolean) As DateTime
        On Error GoTo L0
        Dim cm As SqlCommand
        Dim objectId As String
        Dim configurationDatabaseName As String = ""
        Dim getPropertiesQuery As String = ""
        Dim getPropertiesValuesFromDb As String = ""
        Dim lastRuntime As DateTime
        objectId = ""
        Dim cn As SqlConnection = Nothing
        cm = Nothing
        Dim job As SPJobDefinition
        Dim jobDefintionCollection As SPJobDefinitionCollection = Nothing

        ' The local farm's Name is used as the database name to connect to, and an empty name
        ' skips the database read entirely.
        configurationDatabaseName = SPFarm.Local.Name
        Dim web As SPWeb = Nothing
        Dim site = New SPSite(webUrl)
        web = site.OpenWeb()
        jobDefintionCollection = web.Site.WebApplication.JobDefinitions
        If Not jobDefintionCollection Is Nothing Then
            For Each job In jobDefintionCollection
                If job.Name = "job-change-log-expiration" Then
                    objectId = job.Id.ToString
                    Exit For
                End If
            Next

            If Not String.IsNullOrEmpty(configurationDatabaseName) Then
                cn = Data.OpenConnection(configurationDatabaseName, isTempTask, taskName)
                ' When no job matched, objectId stays empty and the query finds no row.
                ' ExecuteScalar then yields Nothing, LoadXml fails and is logged, and the parsing
                ' steps that follow fail in turn while lastRuntime keeps its default.
                getPropertiesQuery = "Select Properties from Objects where Id='" & objectId & "'"
                If Not cn Is Nothing AndAlso cn.State = System.Data.ConnectionState.Open Then
                    cm = New SqlClient.SqlCommand(getPropertiesQuery, cn)

                    If Not cm Is Nothing Then
                        getPropertiesValuesFromDb = CType(cm.ExecuteScalar(), String)
                        cm = Nothing
                    End If
                    cn.Close()
                    cn = Nothing
                End If
            End If
            Dim xmlDoc = New System.Xml.XmlDocument
            xmlDoc.LoadXml(getPropertiesValuesFromDb)
            ' Only the last child of the document's first node is examined. Its inner text is
            ' parsed only if one of its attributes has the value m_LastUpdatedTime.
            Dim Child As XmlNodeList = xmlDoc.ChildNodes.Item(0).ChildNodes
            Dim lastNode As XmlNode = Child(Child.Count - 1)
            For Each att As XmlAttribute In lastNode.Attributes
                If att.Value = "m_LastUpdatedTime" Then
                    Dim lastupdateTime = DateTime.Parse(lastNode.InnerXml)
                    ' The stored time is parsed with DateTime.Parse and converted to local time,
                    ' so a value read as 08:00 UTC on a UTC+2 machine comes back as 10:00.
                    lastRuntime = lastupdateTime.ToLocalTime()
                End If
            Next

            Child = Nothing
            lastNode = Nothing
            jobDefintionCollection = Nothing

        End If
        ' The SPWeb and SPSite are disposed before returning. An earlier error does not skip this
        ' step because Resume Next carries execution on to it.
        If Not web Is Nothing Then web.Dispose()
        If Not site Is Nothing Then site.Dispose()
        Return lastRuntime
' Logs the error number, description and URL separated by tabs, then resumes at the statement
' after the one that failed.
L0:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetLastUpdateTimeOfChangeLogJobFromSPConfigDb()", CStr(Err.Number) & vbTab & Err.Description & vbTab & webUrl)
        Resume Next
    End Function
    ''' <summary>
    ''' Returns its results through ByRef parameters and only changes them when the
    ''' job-change-log-expiration job is found. isJobNeverRunYet is set to True when LastRunTime is
    ''' DateTime.MinValue, and the start time then becomes the root web's creation time. Otherwise,
    ''' when addRetentionPeriod is set, the start time is the last run minus the retention period,
    ''' or the web's creation time if expiration is disabled. A last run at 10:00 with a 60-day
    ''' retention period gives 10:00 sixty days earlier.
    ''' </summary>
    Public Shared Sub GetLastRunTimeOfChangeLogJob(ByVal webUrl As String, ByRef lastRunTime As DateTime, ByRef isJobNeverRunYet As Boolean, Optional ByVal addRetentionPeriod As Boolean = False, Optional ByRef startTimeBasedOnlastRunTime As DateTime = Nothing)
        Try
            Const jobName As String = "job-change-log-expiration"
            Dim webApp As SPWebApplication = Nothing
            Dim jobDefintionCollection As SPJobDefinitionCollection = Nothing
            Dim breakCall = False
            Using site As New SPSite(webUrl)
                If Not site Is Nothing Then
                    webApp = site.WebApplication
                    If Not webApp Is Nothing Then
                        jobDefintionCollection = webApp.JobDefinitions
                        If Not jobDefintionCollection Is Nothing And jobDefintionCollection.Count > 0 Then
                            For Each job In jobDefintionCollection

                                If job.Name = jobName Then
                                    lastRunTime = job.LastRunTime
                                    If lastRunTime = DateTime.MinValue Then
                                        isJobNeverRunYet = True
                                        Using web = site.OpenWeb()
                                            If Not web Is Nothing Then
                                                startTimeBasedOnlastRunTime = web.Created
                                            End If
                                        End Using
                                        breakCall = True
                                        Exit For
                                    Else
                                        isJobNeverRunYet = False
                                        If addRetentionPeriod = True Then
                                            If webApp.ChangeLogExpirationEnabled Then
                                                ' A retention period reaching back past
                                                ' DateTime.MinValue makes Subtract throw. The outer
                                                ' Catch logs it and the start time keeps its
                                                ' previous value.
                                                If IsDate(lastRunTime.Subtract(webApp.ChangeLogRetentionPeriod)) Then
                                                    startTimeBasedOnlastRunTime = lastRunTime.Subtract(webApp.ChangeLogRetentionPeriod)
                                                End If
                                            Else
                                                Using web = site.OpenWeb()
                                                    If Not web Is Nothing Then
                                                        startTimeBasedOnlastRunTime = web.Created
                                                    End If
                                                End Using
                                            End If
                                        End If
                                        breakCall = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetLastRunTimeOfChangeLogJob()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the web application's change-log retention period as whole days. TimeSpan.Days drops
    ''' any remainder, so 60 days and 12 hours returns 60. If the site or web application cannot be
    ''' obtained, the error is logged, execution resumes, and 0 is returned.
    ''' </summary>
    Public Shared Function GetMaximumDaysAllowedForChangeLogRetentionPeriodInDays(ByVal webUrl As String) As Integer
        On Error GoTo L0
        Dim returnVAlue As Integer
        Dim site As SPSite
        Dim webApp As SPWebApplication = Nothing
        site = New SPSite(webUrl)
        If Not site Is Nothing Then
            webApp = site.WebApplication
            If Not webApp Is Nothing Then
                returnVAlue = webApp.ChangeLogRetentionPeriod.Days
            End If
        End If
        If Not site Is Nothing Then site.Dispose()
        Return returnVAlue
' Logs the error number, description and URL, then resumes after the failing statement, so the
' site is still disposed and the current value is returned.
L0:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetMaximumDaysAllowedForChangeLogRetentionPeriodInDays()", CStr(Err.Number) & vbTab & Err.Description & vbTab & webUrl)
        Resume Next
    End Function

End Class
