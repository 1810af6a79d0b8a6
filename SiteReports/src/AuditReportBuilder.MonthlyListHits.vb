' Builds a per-list monthly hit table in the app database from IIS-log usage data and then tidies
' that table's schema. WriteListHitsMonthlyInfoIntoDB2 drives the run: it starts background usage
' calculations, waits for them, and then calls WriteListHitsForList for each list in scope, either
' directly or through ProcessListTemplates. WriteListHitsForList turns one list's staged usage
' rows into a row of the ListHitsMonthlyUsage table, adding month columns as they appear. It
' records every column name it writes in KnownColumnNames. Once all lists are written, the driver
' drops table columns that were not recorded, zeroes nulls, computes sums and drops the staging
' table, so the driver must run only after the per-list writes.
Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Collects every column name WriteListHitsForList builds during a run. The monthly method
    ''' treats any table column absent from it as stale and drops it, so it must be set before
    ''' either method runs.
    ''' </summary>
    Dim KnownColumnNames As List(Of String)

#Region "List Hits Monthly"

    ''' <summary>
    ''' List Hits for Month
    ''' </summary>
    Private Sub WriteListHitsMonthlyInfoIntoDB2(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing)
        ' Runs in three stages. First it starts the usage calculations, which happens only when
        ' IIS-log reporting is on and configured. It then waits for those calculations and writes
        ' each list in scope, and last it cleans the monthly table. A stop request before the
        ' waits exits with nothing written.
        Try
            UpdateStatus("Working on '" & _siteUrl & "'", 0)

            ' Loads the settings into the Common flags, and IISLogBasedUsageReport is read from
            ' them right below.
            Pelvera.PELMEDOR.CommonFunctions.GetUsageReportSettings(Pelvera.PELMEDOR.Common.IISLogBasedUsageReport, Pelvera.PELMEDOR.Common.SystemActivityForUsageReport)

            If CheckIfTaskRunStopped() Then Exit Sub

            Dim SpecificSite As Microsoft.SharePoint.SPSite = Nothing

            If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport Then

                Dim SpecificWeb As Microsoft.SharePoint.SPWeb = Nothing

                ' Without configured log directories, nothing is started here and only an error
                ' line is logged.
                If Pelvera.PELMEDOR.Common.CheckIISLogUsageSettings() = True Then
                    Pelvera.PELMEDOR.Common.GReportName = "List Hits - Monthly Usage"
                    Pelvera.PELMEDOR.Common.GReportURL = _siteUrl

                    Dim SpecificSPWebApp As Microsoft.SharePoint.Administration.SPWebApplication = Microsoft.SharePoint.Administration.SPWebApplication.Lookup(New Uri(_siteUrl))
                    ' Collects web URLs for the web application on a background delegate, and its
                    ' result is awaited at the EndInvoke further down.
                    Pelvera.PELMEDOR.Common.populateWebUrlsResult = Pelvera.PELMEDOR.Common.populateWebUrlsInvoker.BeginInvoke(SpecificSPWebApp, Nothing, Nothing)

                    ' SpecificSite stays open until after both EndInvoke calls, because the
                    ' background callback works on SpecificWeb, which is opened from it.
                    SpecificSite = New Microsoft.SharePoint.SPSite(_siteUrl)
                    SpecificWeb = SpecificSite.OpenWeb()

                    CalculateAsyncResult = CalculateWebCallback.BeginInvoke(SpecificWeb, Nothing, Nothing)

                    Dim WebAppReport As New WebApplicationReport
                    ' Runs on this thread while both background delegates run, so the page-usage
                    ' work overlaps the URL collection and the web calculation.
                    WebAppReport.GetWebApplicationPageUsageInformation2(SpecificSPWebApp, StatusUpdater, StatusUpdateSource)

                Else
                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListHitsInformation()", "This report Report Name: " & Pelvera.PELMEDOR.Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
                End If

            End If


            If CheckIfTaskRunStopped() Then Exit Sub

            ' EndInvoke blocks until each delegate finishes and rethrows any exception it raised,
            ' which sends that exception to the outer Catch. Both calls must come before the site
            ' is disposed.
            CalculateWebCallback.EndInvoke(CalculateAsyncResult)
            Pelvera.PELMEDOR.Common.populateWebUrlsInvoker.EndInvoke(Pelvera.PELMEDOR.Common.populateWebUrlsResult)
            If SpecificSite IsNot Nothing Then SpecificSite.Dispose()

            ' One connection carries all the schema cleanup after the per-list writes.
            ' WriteListHitsForList opens its own connection for each list.
            Using PELMEDORConnection As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")


                WriteListHitsInitialIntoDb(_web, Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData)

                Dim ListHitsColumn As New List(Of String)

                ' The "All" template setting, or scope 3, writes lists regardless of template.
                ' Otherwise only lists whose template name was selected are written. `Or`
                ' evaluates both sides, which is harmless here.
                If _listTemplateNames = "All" Or _scopeMode = 3 Then
                    If _scopeMode = 1 Then
                        Try
                            ' Reverse works in place on the shared list, so whoever reads
                            ' ListOfUrlToCalculateData later sees it reversed, and a second call
                            ' restores the first order.
                            Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                            For Each siteurl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                                ' A stop request ends the loop but still lets the schema cleanup
                                ' and the staging-table drop below run.
                                If CheckIfTaskRunStopped() Then Exit For
                                Try
                                    ' Each URL gets its own site and web, disposed at End Using.
                                    ' The inner Catch logs a failing site and moves on to the next
                                    ' URL.
                                    Using site1 As New Microsoft.SharePoint.SPSite(siteurl), web1 As Microsoft.SharePoint.SPWeb = site1.OpenWeb()
                                        Dim webListCollection As Microsoft.SharePoint.SPListCollection = web1.Lists
                                        For Each webList As Microsoft.SharePoint.SPList In webListCollection
                                            WriteListHitsForList(web1, webList)
                                        Next
                                    End Using
                                Catch ex As Exception
                                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1 loop", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1", ex.Message)
                        End Try
                    ElseIf _scopeMode = 2 Then
                        Try
                            Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                            For Each siteurl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                                If CheckIfTaskRunStopped() Then Exit For
                                Try
                                    Using site1 As New Microsoft.SharePoint.SPSite(siteurl), web1 As Microsoft.SharePoint.SPWeb = site1.OpenWeb()
                                        Dim webListCollection As Microsoft.SharePoint.SPListCollection = web1.Lists
                                        For Each webList As Microsoft.SharePoint.SPList In webListCollection
                                            WriteListHitsForList(web1, webList)
                                        Next
                                    End Using
                                Catch ex As Exception
                                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2 loop", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2", ex.Message)
                        End Try

                    ElseIf _scopeMode = 3 Then ' 3- Specified List

                        Dim webListCollection As Microsoft.SharePoint.SPListCollection = web.Lists

                        ' Scope 3 writes only the single _list, against the web passed in, without
                        ' opening any other site.
                        WriteListHitsForList(web, _list)

                    End If
                Else ' Specified List Template
                    ' With named templates, scope 1 walks every collected URL and scope 2 searches
                    ' only the passed web. Any other scope writes nothing.
                    If _scopeMode = 1 Then
                        Try
                            Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                            For Each siteurl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                                Try
                                    Using site1 As New Microsoft.SharePoint.SPSite(siteurl), web1 As Microsoft.SharePoint.SPWeb = site1.OpenWeb()
                                        ProcessListTemplates(web1)
                                    End Using
                                Catch ex As Exception
                                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1 loop list template", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1", ex.Message)
                        End Try

                    ElseIf _scopeMode = 2 Then
                        ProcessListTemplates(web)

                    End If

                End If
                Dim Columns As New List(Of String)
                ' Reads the monthly table's current column names from the catalog views.
                Dim SelectQuery As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                SelectQuery += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                SelectQuery += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                SelectQuery += "WHERE c.object_id = OBJECT_ID('ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "')"
                Using sqlcommand As New SqlClient.SqlCommand(SelectQuery, PELMEDORConnection)
                    Using dr As SqlClient.SqlDataReader = sqlcommand.ExecuteReader
                        While dr.Read
                            Columns.Add(dr.GetString(0))
                        End While
                    End Using
                End Using
                Dim colmissinfew As New List(Of String)
                Dim enumList As New List(Of String)(Columns)
                ' Iterates a copy because Columns is changed inside the loop. A column name that
                ' no list produced in this run, such as a month seen only in an earlier run, is
                ' queued for removal.
                For Each colname In enumList
                    If KnownColumnNames.Contains(colname) = False Then
                        colmissinfew.Add(colname)
                        Columns.Remove(colname)

                    End If
                Next
                If colmissinfew.Count > 0 Then
                    For Each colname In colmissinfew
                        Dim s As String = String.Empty
                        ' SQL Server will not drop a column that still has a default constraint
                        ' bound to it. Every integer column here was created with "default 0", so
                        ' each of its constraints is found and dropped first.
                        s = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        s += " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        s += " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        s += " where c.Name = @ColumnName AND df.parent_object_id = OBJECT_ID('ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "')"
                        Using deletecommand As New SqlClient.SqlCommand(s, PELMEDORConnection)
                            deletecommand.Parameters.AddWithValue("@ColumnName", colname)
                            Using dr As SqlClient.SqlDataReader = deletecommand.ExecuteReader
                                If dr.HasRows Then
                                    While dr.Read
                                        Using connection As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                                            ' The reader on PELMEDORConnection is still open here,
                                            ' and a connection without multiple active result
                                            ' sets runs only one command at a time, so each
                                            ' constraint is dropped over a fresh connection.
                                            Using del As New SqlClient.SqlCommand("ALTER TABLE [ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "] DROP CONSTRAINT [" & dr.GetString(0).Replace("]", "]]") & "]  ", connection)
                                                del.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        ' Brackets with doubled closing brackets keep column names that contain
                        ' spaces or "]" valid in the statement.
                        Using altercmd As New SqlClient.SqlCommand("Alter table ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & " drop column  [" & colname.Replace("]", "]]") & "]  ", PELMEDORConnection)
                            altercmd.ExecuteNonQuery()
                        End Using

                    Next
                End If
                ' After the four text columns are taken out, only the integer columns remain,
                ' which are Total Hits and the month columns. Those are the columns passed on to
                ' null-to-zero and summing.
                Columns.Remove("Web URL")
                Columns.Remove("Web Title")
                Columns.Remove("List URL")
                Columns.Remove("List Name")
                Pelvera.PELMEDOR.CommonFunctions.UpdateTableNullValuesToZero(PELMEDORConnection, Columns, "ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName)
                Pelvera.PELMEDOR.CommonFunctions.CalculateColumnSum("ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName)


                ' The staging table is dropped only after every list has read from it. An
                ' exception earlier in this method skips the drop and leaves the table in place.
                Using DropCommand As New SqlClient.SqlCommand("Drop table UsageListHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " ", PELMEDORConnection)
                    DropCommand.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsMonthlyInfoIntoDB()", ex.Message & vbTab & web.Url)
        Finally
            ' The web passed in by the caller is disposed here even on an early Exit Sub, so the
            ' caller must not use it after this call.
            web.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Summarises one list's staged usage rows into one row and appends it to the monthly table.
    ''' The table is created on first use and widened with any new month columns. Afterwards the
    ''' list's rows are deleted from UsageHitsTable. Failures are logged, not thrown.
    ''' </summary>
    Private Sub WriteListHitsForList(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList)
        Try
            ' A missing list writes nothing.
            If list Is Nothing Then Exit Sub

            UpdateStatus("Retrieving details for '" & list.Title & "'", 0)

            Dim ColumnList As New List(Of String)

            Dim TempWorkTable As New DataTable("Worktable")

            TempWorkTable.Columns.Add("Web Url", Type.GetType("System.String"))
            TempWorkTable.Columns.Add("Web Title", Type.GetType("System.String"))
            TempWorkTable.Columns.Add("List URL", Type.GetType("System.String"))
            ' ColumnList mirrors the work table's column order. Its first four entries are text
            ' columns, and every entry from index 4 on becomes an integer column in SQL.
            Dim pk(1) As DataColumn

            Dim prKey As New DataColumn
            prKey.DataType = Type.GetType("System.String")
            prKey.ColumnName = "List Name"
            TempWorkTable.Columns.Add(prKey)
            pk(0) = prKey
            ColumnList.Add("Web URL")
            ColumnList.Add("Web Title")
            ColumnList.Add("List URL")
            TempWorkTable.Columns.Add("Total Hits", Type.GetType("System.Int32"))
            ColumnList.Add("List Name")
            ColumnList.Add("Total Hits")
            ' List Name is the key, and each call handles a single list, so Find returns nothing
            ' for the first staged row and that list's one row for every later row.
            TempWorkTable.PrimaryKey = pk
            Dim spwebURL As String = web.Url
            Dim spwebTitle As String = web.Title
            Dim listURL As String = list.RootFolder.Url
            Dim listName As String = list.Title
            Using SqlConnection As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                Dim Listurlofspweb As String = list.RootFolder.ServerRelativeUrl
                ' The URL test matches the list's root folder itself and anything below it, so
                ' item and page hits count toward the list.
                Using sqlcmmd As New SqlClient.SqlCommand("Select * from UsageListHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @ListUrl or url like @Url)  ", SqlConnection)
                    ' Matches every usage URL equal to the list's server-relative root folder
                    ' URL or under it, which covers items and pages under the list.
                    sqlcmmd.Parameters.AddWithValue("@ListUrl", Listurlofspweb)
                    sqlcmmd.Parameters.AddWithValue("@Url", Listurlofspweb & "/%")
                    Using Dtr As SqlClient.SqlDataReader = sqlcmmd.ExecuteReader
                        Dim lsturl As String = list.RootFolder.ServerRelativeUrl
                        If Dtr.HasRows Then
                            While (Dtr.Read)
                                Dim WorkRow As DataRow = TempWorkTable.Rows.Find(New Object() {listName})
                                If WorkRow Is Nothing Then
                                    Dim dat As Date
                                    ' Staged rows are read by ordinal: field 2 is the hit date and
                                    ' field 3 is the hit value.
                                    dat = Dtr.GetDateTime(2)
                                    Dim month = dat.ToString("MM")
                                    dat = Dtr.GetDateTime(2)
                                    Dim year = dat.ToString("yyyy")
                                    Dim colmonthname As String = String.Empty
                                    ' The month column is named SelectMonthName of the two-digit
                                    ' month followed by the four-digit year. For example, a date
                                    ' in March 2024 gives SelectMonthName("03") & "2024".
                                    colmonthname = Pelvera.PELMEDOR.CommonFunctions.SelectMonthName(month)
                                    If TempWorkTable.Columns.Contains(colmonthname & year) = False Then
                                        TempWorkTable.Columns.Add(colmonthname & year, Type.GetType("System.Int32"))
                                        TempWorkTable.Columns.Item(colmonthname & year).DefaultValue = 0
                                        ColumnList.Add(colmonthname & year)

                                    End If
                                    ' The values go in by position, and the sixth fills the month
                                    ' column just added. If the first row's hit value is 7, the
                                    ' row starts as Total Hits 7 and that month 1. Month cells
                                    ' count staged rows, while Total Hits adds up their hit
                                    ' values.
                                    TempWorkTable.Rows.Add(spwebURL, spwebTitle, lsturl, listName, Dtr.GetInt32(3), 1)
                                Else
                                    ' Each later row adds its hit value to Total Hits and one to
                                    ' its month's count. For example, a second March row with
                                    ' value 5 makes the row Total Hits 12 and March 2.
                                    Dim HitValue As Integer = Dtr.GetInt32(3)
                                    Dim dat As Date = Dtr.GetDateTime(2)
                                    Dim month = dat.ToString("MM")
                                    dat = Dtr.GetDateTime(2)
                                    Dim year = dat.ToString("yyyy")
                                    Dim colmonthname As String = String.Empty
                                    colmonthname = Pelvera.PELMEDOR.CommonFunctions.SelectMonthName(month)
                                    If TempWorkTable.Columns.Contains(colmonthname & year) Then
                                        WorkRow.BeginEdit()
                                        WorkRow.Item("Total Hits") += HitValue
                                        ' Treats a null month cell as zero so the increment starts
                                        ' from zero.
                                        If WorkRow.Item(colmonthname & year) Is DBNull.Value Then
                                            WorkRow.Item(colmonthname & year) = 0
                                        End If
                                        WorkRow.Item(colmonthname & year) += 1
                                        WorkRow.EndEdit()
                                    Else
                                        ' This is the first row for this month once the list's row
                                        ' already exists, so the cell is set to 1 rather than
                                        ' incremented.
                                        TempWorkTable.Columns.Add(colmonthname & year, Type.GetType("System.String"))
                                        TempWorkTable.Columns.Item(colmonthname & year).DefaultValue = 0
                                        ColumnList.Add(colmonthname & year)
                                        WorkRow.BeginEdit()
                                        WorkRow.Item("Total Hits") += HitValue
                                        WorkRow.Item(colmonthname & year) = 1
                                        WorkRow.EndEdit()
                                    End If

                                End If

                            End While
                        Else
                            ' A list with no staged rows still gets a row, with Total Hits 0 and
                            ' no month columns.
                            TempWorkTable.Rows.Add(spwebURL, spwebTitle, lsturl, listName, 0)
                        End If
                    End Using
                End Using
                Dim TypeOfColumns As String = String.Empty
                TypeOfColumns = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[List URL] nvarchar(max),[List Name] nvarchar(max),"
                ' For columns [Web URL, Web Title, List URL, List Name, Total Hits, M], the loop
                ' appends "[Total Hits] integer default 0 null ," and the same for [M]. The last
                ' comma is cut and ") " is added, which closes the CREATE TABLE column list.
                For ind As Integer = 4 To ColumnList.Count - 1
                    TypeOfColumns += "[" & ColumnList(ind).Replace("]", "]]") & "] integer default 0 null   ,"
                Next
                TypeOfColumns = TypeOfColumns.Remove(TypeOfColumns.LastIndexOf(","))
                TypeOfColumns += ") "
                ' The table is created only once. Later lists with new months reach the table
                ' through the ALTER statements below.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(SqlConnection, "ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName, "") = False Then
                    Using createCommand As New SqlClient.SqlCommand("Create table ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "( " & TypeOfColumns & "", SqlConnection)
                        createCommand.ExecuteNonQuery()
                    End Using
                End If
                Dim Columns As New List(Of String)

                Dim SelectQuery As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                SelectQuery += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                SelectQuery += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                SelectQuery += "WHERE c.object_id = OBJECT_ID('ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & "')"
                Using sqlcommand As New SqlClient.SqlCommand(SelectQuery, SqlConnection)
                    Using dr As SqlClient.SqlDataReader = sqlcommand.ExecuteReader
                        While dr.Read
                            Columns.Add(dr.GetString(0))
                        End While
                    End Using
                End Using
                ' Records this list's column names so the monthly method keeps them during its
                ' cleanup.
                For Each knownName In ColumnList
                    If Not KnownColumnNames.Contains(knownName) Then
                        KnownColumnNames.Add(knownName)

                    End If
                Next
                Dim enumList As New List(Of String)(ColumnList)


                ' Adds any column from this list that the table lacks, with the same integer
                ' default 0, before the bulk copy maps to it.
                For Each colname In enumList
                    If Columns.Contains(colname) = False Then
                        If ColumnList.Contains(colname) = False Then
                            ColumnList.Add(colname)
                        End If
                        Using altercmd As New SqlClient.SqlCommand("Alter table ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & " add  [" & colname.Replace("]", "]]") & "] integer default 0 null ", SqlConnection)
                            altercmd.ExecuteNonQuery()
                        End Using

                    End If
                Next
                Using sbulkcopy As New SqlClient.SqlBulkCopy(SqlConnection)
                    sbulkcopy.BulkCopyTimeout = 0 'no timeout
                    ' Mapping is by name, so the table's column order does not matter. Month cells
                    ' this list lacks are filled by the table, and any nulls there are zeroed
                    ' later by UpdateTableNullValuesToZero.
                    For Each mappedName In ColumnList
                        sbulkcopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(mappedName, mappedName))
                    Next
                    ' Sends the list's rows in one batch, which here is the single row, or none if
                    ' Find never created one.
                    sbulkcopy.BatchSize = TempWorkTable.Rows.Count
                    sbulkcopy.DestinationTableName = "ListHitsMonthlyUsage" & Pelvera.PELMEDOR.Common.TaskTableName & ""
                    sbulkcopy.WriteToServer(TempWorkTable)
                    sbulkcopy.Close()
                End Using
                TempWorkTable.Rows.Clear()
                ' Delete the list hits temporary data from UsageHitsTable
                Using deleteCommand As New SqlClient.SqlCommand("Delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url like @Url  ", SqlConnection)
                    ' The prefix pattern removes every UsageHitsTable row whose URL starts with
                    ' the list's server-relative root folder URL.
                    deleteCommand.Parameters.AddWithValue("@Url", Listurlofspweb & "%")
                    deleteCommand.ExecuteNonQuery()
                End Using

            End Using


        Catch ex As Exception
            ' The list is non-null here, because a missing list leaves the method before any work
            ' is done.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsMonthlyInfoIntoDBUsingIISLog()", list.RootFolder.ServerRelativeUrl, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes hits for every list in the web whose base template matches one of the template names
    ''' in _listTemplateNames. Names are separated by "|", and a web template's numeric type links
    ''' it to its lists. A stop request ends the whole scan.
    ''' </summary>
    Private Sub ProcessListTemplates(ByVal web As Microsoft.SharePoint.SPWeb)
        Dim listtempNumber As String = ""

        Dim AllListList As Microsoft.SharePoint.SPListCollection = web.Lists
        Dim ListTempCollection As Microsoft.SharePoint.SPListTemplateCollection = web.ListTemplates

        Dim SelectedListTemplatesInCollection() As String
        If _listTemplateNames.Contains("|") Then
            ' "A|B" yields two names, and any name that matches no template in the web is simply
            ' never matched.
            SelectedListTemplatesInCollection = _listTemplateNames.Split("|"c)
        Else
            ' ReDim with upper bound 1 makes two slots, so the single name sits in slot 0 and slot
            ' 1 stays Nothing.
            ReDim SelectedListTemplatesInCollection(1)
            SelectedListTemplatesInCollection(0) = _listTemplateNames
        End If

        For Each tempList As Microsoft.SharePoint.SPListTemplate In ListTempCollection
            If CheckIfTaskRunStopped() Then Exit Sub

            For tempNo As Integer = 0 To SelectedListTemplatesInCollection.Length - 1
                If tempList.Name = SelectedListTemplatesInCollection(tempNo) Then
                    ' The template's numeric type is kept as text and converted back for the
                    ' comparison with each list's base template.
                    listtempNumber = CInt(tempList.Type)
                    For Each list As Microsoft.SharePoint.SPList In AllListList
                        If CheckIfTaskRunStopped() Then Exit Sub

                        ' A list is written once for each selected name that matches its template,
                        ' so a name repeated in the setting writes that list again.
                        If CInt(list.BaseTemplate) = listtempNumber Then
                            WriteListHitsForList(web, list)
                        End If
                    Next
                    ' Cleared so no stale template number carries over to the next name or
                    ' template.
                    listtempNumber = ""
                End If
            Next
        Next
    End Sub

#End Region


End Class
