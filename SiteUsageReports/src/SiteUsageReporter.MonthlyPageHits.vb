' Moves per-page usage records from the task's usage page hits table into a monthly summary table,
' with one row per page holding a total hit count and one integer column for each month and year
' seen. WriteMonthlyPageHits chooses the webs from the report scope and hands each one to
' ProcessWebPageHits. That is the URL table, the shared URL list, or the current web. It then
' drops summary columns that are absent from _knownColumns and sets nulls to zero.
' ProcessWebPageHits builds one web's rows in a DataTable, creates or widens the summary table,
' bulk copies the rows and then deletes the source records it consumed. _knownColumns is filled by
' ProcessWebPageHits and read by the cleanup, so the cleanup is only correct after the processing
' it follows.
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR.CommonFunctions

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "Private Variables"


#End Region

    ''' <summary>
    ''' Runs the page hit aggregation for the selected scope and then tidies the summary table's
    ''' columns. Errors inside a scope are logged and the column cleanup still runs. The web passed
    ''' in is disposed in the Finally block whatever the scope, so callers must not use it
    ''' afterwards.
    ''' </summary>
    Private Sub WriteMonthlyPageHits(ByVal CurrentWeb As SPWeb)


        Try


            UpdateProgressStatus2("Working on '" & _siteUrl & "'", 0)
            Dim TableColumnsList As New List(Of String)

            ' Scope 1 takes its webs from the task's URL table, but only when the usage table
            ' holds at least one record.
            If (_reportScope = 1) Then
                Try
                    Using TopReportDBConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")

                        Dim count As Integer
                        Using CMD As New SqlClient.SqlCommand("select count([URL]) from UsagePageHitsTable" & Common.TaskTableName & "", TopReportDBConnection)

                            count = CInt(CMD.ExecuteScalar())
                        End Using
                        If (count > 0) Then
                            ' Only the third column, AbsoluteUrl, is read. It is what the SPSite
                            ' constructor receives.
                            Using CMD1 As New SqlClient.SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", TopReportDBConnection)
                                Using SDR As SqlClient.SqlDataReader = CMD1.ExecuteReader()

                                    While SDR.Read

                                        Dim UrlofSite As String = String.Empty

                                        Try
                                            ' Cancellation is checked before each URL, so a web
                                            ' already being processed finishes before the loop
                                            ' stops.
                                            If NeedToCancelReportDataCollection2() Then Exit While

                                            UrlofSite = SDR.GetString(2)


                                            Using siteCollection As New SPSite(UrlofSite), SPweblist As SPWeb = siteCollection.OpenWeb()

                                                ProcessWebPageHits(SPweblist)


                                            End Using
                                        Catch ex As Exception
                                            ' A failure on one URL is logged with that URL and the
                                            ' loop moves on to the next row.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Processing usage page hits for every web", UrlofSite, ex.Message)
                                        End Try
                                    End While
                                End Using
                            End Using

                        End If
                    End Using


                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 1", ex.Message)
                End Try
            End If
            If (_reportScope = 2) Then

                Try
                    ' Reverse works in place on the shared list, so each call flips its order
                    ' again for any later reader. Each processed web deletes the usage records it
                    ' matched. This means the processing order decides which web claims records
                    ' that more than one web's URL filter matches.
                    Common.ListOfUrlToCalculateData.Reverse()
                    For Each url As String In Common.ListOfUrlToCalculateData

                        Try
                            If NeedToCancelReportDataCollection2() Then
                                Exit For
                            End If
                            Using siteCollection As New SPSite(url), SPweblist As SPWeb = siteCollection.OpenWeb()
                                ProcessWebPageHits(SPweblist)
                            End Using

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2 loop", ex.Message)
                        End Try


                    Next

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB", "Scope 2", ex.Message)
                End Try

            End If
            ' Scope 3 processes only the web passed in. Any other scope value skips processing and
            ' goes straight to the column cleanup.
            If (_reportScope = 3) Then
                ProcessWebPageHits(CurrentWeb)
            End If

            TableColumnsList.Clear()
            ' Lists the summary table's column names. The left joins keep columns that have no
            ' index. If the table does not exist, OBJECT_ID yields NULL and no names are returned,
            ' so nothing is dropped.
            Dim sqlquery As String = "SELECT  c.name 'Column Name'" & _
      " FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id" & _
      " LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id" & _
      " LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id" & _
      " WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"
            Using TopReportDBConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")

                Using comd As New SqlCommand(sqlquery, TopReportDBConnection)
                    Using sdre As SqlDataReader = comd.ExecuteReader
                        While sdre.Read

                            TableColumnsList.Add(sdre.GetString(0))

                        End While
                    End Using
                End Using
                Dim currentListOfColumns As New List(Of String)(TableColumnsList)
                Dim removingColumnList As New List(Of String)
                ' Any table column not in _knownColumns is treated as stale and removed along
                ' with its data. The fixed columns are always kept, also when no web was
                ' processed. The loop runs over a copy so that TableColumnsList can change
                ' inside it.
                For Each s1 As String In currentListOfColumns
                    If Not (_knownColumns.Contains(s1) Or s1 = "Web URL" Or s1 = "Web Title" Or s1 = "Page URL" Or s1 = "Last Accessed Date" Or s1 = "Total Hits") Then
                        removingColumnList.Add(s1)
                        TableColumnsList.Remove(s1)
                    End If
                Next
                ' SQL Server refuses to drop a column while a default constraint is bound to it.
                ' The columns added by ProcessWebPageHits carry "default 0", so their constraints
                ' are found and dropped first.
                If removingColumnList.Count > 0 Then
                    For Each remCol As String In removingColumnList
                        Dim multipledefalutconstraintQuery As String = String.Empty

                        multipledefalutconstraintQuery = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        multipledefalutconstraintQuery += " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        multipledefalutconstraintQuery += " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        multipledefalutconstraintQuery += " where c.Name = @ColumnName and t.name = @TableName"
                        Using mltCMD As New SqlCommand(multipledefalutconstraintQuery, TopReportDBConnection)
                            mltCMD.Parameters.AddWithValue("@ColumnName", remCol)
                            mltCMD.Parameters.AddWithValue("@TableName", "PageHitsMonthlyUsage" & Common.TaskTableName)
                            Using mltSDR As SqlDataReader = mltCMD.ExecuteReader
                                If mltSDR.HasRows = True Then
                                    While mltSDR.Read
                                        ' A second connection is opened because mltSDR still holds
                                        ' TopReportDBConnection open while the constraints are
                                        ' dropped.
                                        Using ConnectionMT As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                            Using dropcommand_mt As New SqlCommand("ALTER TABLE [PageHitsMonthlyUsage" & Common.TaskTableName & "] DROP CONSTRAINT [" & mltSDR.GetString(0) & "]  ", ConnectionMT)
                                                dropcommand_mt.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        ' The column is dropped on the main connection only after the constraint
                        ' reader has been closed.
                        Using commexceute As New SqlCommand("Alter table PageHitsMonthlyUsage" & Common.TaskTableName & " drop column  [" & remCol & "]  ", TopReportDBConnection)
                            commexceute.ExecuteNonQuery()

                        End Using
                    Next
                End If
                ' Only the four text and date columns are taken out. Total Hits and the month
                ' columns remain, so only those get their nulls set to zero.
                TableColumnsList.Remove("Web URL")
                TableColumnsList.Remove("Web Title")
                TableColumnsList.Remove("Page URL")
                TableColumnsList.Remove("Last Accessed Date")
                CommonFunctions.UpdateTableNullValuesToZero(TopReportDBConnection, TableColumnsList, "PageHitsMonthlyUsage" & Common.TaskTableName)


            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlyPageHitsInfoIntoDB()", ex.Message & vbTab & CurrentWeb.Url)

        Finally
            ' Disposes the caller's web on every path, including after an exception.
            CurrentWeb.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Aggregates one web's usage records into page rows and appends them to the summary table. It
    ''' then deletes those records from the usage table. Exceptions are logged and not rethrown, so
    ''' the scope loops in WriteMonthlyPageHits continue with the next web.
    ''' </summary>
    Private Sub ProcessWebPageHits(ByVal CurrentWeb As SPWeb)

        Try
            ' The flag is local and starts False, so the status message is shown once on every
            ' call.
            Dim detailsAnnounced As Boolean = False

            If (detailsAnnounced = False) Then
                UpdateProgressStatus2("Retrieving details for '" & CurrentWeb.Title & "'", 0)
                detailsAnnounced = True
            End If
            Dim TableColumnsList As New List(Of String)
            Dim workTable As New DataTable("Worktable")
            ' Column order here is relied on by the positional Rows.Add below. TableColumnsList
            ' mirrors it so that index 4 is Total Hits and the month columns start at index 5.
            workTable.Columns.Add("Web Url", System.Type.GetType("System.String"))
            workTable.Columns.Add("Web Title", System.Type.GetType("System.String"))
            Dim KeyColumn(1) As DataColumn
            Dim ColumnName As New DataColumn
            ColumnName.DataType = System.Type.GetType("System.String")
            ColumnName.ColumnName = "Page URL"
            workTable.Columns.Add(ColumnName)
            KeyColumn(0) = ColumnName
            TableColumnsList.Add("Web URL")
            TableColumnsList.Add("Web Title")
            TableColumnsList.Add("Page URL")
            workTable.Columns.Add("Last Accessed Date", System.Type.GetType("System.DateTime"))
            workTable.Columns.Add("Total Hits", System.Type.GetType("System.Int32"))
            TableColumnsList.Add("Last Accessed Date")
            TableColumnsList.Add("Total Hits")
            ' The key on Page URL is what lets Rows.Find merge several usage records for the same
            ' page into one row.
            workTable.PrimaryKey = KeyColumn
            Dim siteurl As String = CurrentWeb.Url
            Dim webTitle As String = CurrentWeb.Title
            Using TopReportDBConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")


                Dim LocalWebUrl As String = CurrentWeb.ServerRelativeUrl

                ' The usage table is read by ordinal: 0 is the page URL, 2 is the access time and
                ' 3 is the hit count. The pattern from UrlsBelow is matched with backslash as the
                ' LIKE escape character.
                Using SelectQuery As New SqlClient.SqlCommand("Select * from UsagePageHitsTable" & Common.TaskTableName & " where url = @Url or url like @UrlPrefix escape '\'  ", TopReportDBConnection)
                    SelectQuery.Parameters.AddWithValue("@Url", LocalWebUrl)
                    SelectQuery.Parameters.AddWithValue("@UrlPrefix", UrlsBelow(LocalWebUrl))


                    Using SDR As SqlClient.SqlDataReader = SelectQuery.ExecuteReader()

                        While SDR.Read
                            Dim foundRecord As DataRow = workTable.Rows.Find(New Object() {SDR.GetString(0)})
                            If foundRecord Is Nothing Then
                                Dim accessTime As Date = SDR.GetDateTime(2)
                                ' Converting through the current culture's short date string drops
                                ' the time of day. For example, 2023-03-15 14:20 becomes midnight
                                ' on 2023-03-15.
                                Dim afterConversionTime As Date = CDate(accessTime.ToShortDateString())
                                accessTime = SDR.GetDateTime(2)
                                ' For that example, monthNumber is "03" and yearText is "2023".
                                ' The month column is then named SelectMonthName("03") followed by
                                ' "2023".
                                Dim monthNumber As String = accessTime.ToString("MM")
                                accessTime = SDR.GetDateTime(2)
                                Dim yearText As String = accessTime.ToString("yyyy")
                                Dim monthName As String = SelectMonthName(monthNumber)
                                If Not (workTable.Columns.Contains(monthName & yearText)) Then


                                    ' DefaultValue is set after the column is added. Rows already
                                    ' in the table therefore get DBNull in this column, which is
                                    ' why the update branch checks for DBNull before incrementing.
                                    workTable.Columns.Add(monthName & yearText, System.Type.GetType("System.Int32"))
                                    workTable.Columns(monthName & yearText).DefaultValue = 0

                                    TableColumnsList.Add(monthName & yearText)
                                End If

                                ' Values are assigned by column position, so this argument
                                ' order must follow the column order built above: Web Url, Web
                                ' Title, Page URL, Last Accessed Date, Total Hits. The count of 1
                                ' goes into this record's month column.
                                Dim newPageRow As DataRow = workTable.Rows.Add(siteurl, webTitle, SDR.GetString(0), afterConversionTime.ToShortDateString, SDR.GetInt32(3))
                                ' Month columns count usage records, not hits. For example, a page
                                ' with a March record of 12 hits and an April record of 5 hits
                                ' ends with Total Hits 17 and a value of 1 in each month column.
                                newPageRow(monthName & yearText) = 1

                            Else
                                Dim PageUrl As String = SDR.GetString(0)
                                Dim TotalHits As Integer = SDR.GetInt32(3)
                                Dim accessTime As Date = SDR.GetDateTime(2)
                                Dim afterConversionTime As Date = CDate(accessTime.ToShortDateString())
                                ' Keeps the later of the stored date and this record's date, so
                                ' the order of the reader's rows does not change the result.
                                If (foundRecord.Item("Last Accessed Date").date > afterConversionTime.Date) Then
                                    afterConversionTime = CDate(foundRecord.Item("Last Accessed Date"))
                                ElseIf (foundRecord.Item("Last Accessed Date").date <= afterConversionTime.Date) Then

                                    afterConversionTime = afterConversionTime
                                End If
                                accessTime = SDR.GetDateTime(2)
                                Dim monthNumber As String = accessTime.ToString("MM")
                                accessTime = SDR.GetDateTime(2)
                                Dim yearText As String = accessTime.ToString("yyyy")
                                Dim monthName As String = SelectMonthName(monthNumber)
                                If (workTable.Columns.Contains(monthName & yearText)) Then

                                    foundRecord.BeginEdit()
                                    foundRecord.Item("Total Hits") += TotalHits
                                    foundRecord.Item("Last Accessed Date") = afterConversionTime.ToShortDateString

                                    ' This row may predate the month column's creation, so a
                                    ' DBNull is turned into 0 before the count is raised.
                                    If (foundRecord.Item(monthName & yearText) Is DBNull.Value) Then
                                        foundRecord.Item(monthName & yearText) = 0
                                    End If
                                    foundRecord.Item(monthName & yearText) += 1
                                    foundRecord.EndEdit()


                                Else

                                    ' Only this row gets 1 in the new column. The other rows stay
                                    ' DBNull here and later become 0 through the column default or
                                    ' UpdateTableNullValuesToZero.
                                    workTable.Columns.Add(monthName & yearText, System.Type.GetType("System.String"))
                                    workTable.Columns(monthName & yearText).DefaultValue = 0
                                    TableColumnsList.Add(monthName & yearText)
                                    foundRecord.BeginEdit()

                                    foundRecord.Item("Last Accessed Date") = afterConversionTime.ToShortDateString
                                    foundRecord.Item("Total Hits") += TotalHits
                                    foundRecord.Item(monthName & yearText) = 1
                                    foundRecord.EndEdit()
                                End If
                            End If
                        End While
                    End Using
                End Using
                Dim createquery As String = String.Empty
                ' The CREATE TABLE column list has the four fixed columns first. The loop below
                ' then adds Total Hits and every month column as nullable integers defaulting to
                ' 0.
                createquery = "[Web URL] nvarchar(max),[Web Title] nvarchar(max),[Page URL] nvarchar(max),[Last Accessed Date] Datetime,"


                For iCol As Integer = 4 To TableColumnsList.Count - 1

                    createquery += "[" & TableColumnsList(iCol) & "] integer default 0 null   ,"
                Next
                ' Strips the trailing comma left by the last appended column and closes the
                ' parenthesis opened in the CREATE text.
                createquery = createquery.Remove(createquery.LastIndexOf(","))
                createquery += ") "

                ' The table is created only by the first web that finds it missing. Later webs
                ' rely on the ALTER TABLE step below for months the table lacks.
                If Not (Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(TopReportDBConnection, "PageHitsMonthlyUsage" & Common.TaskTableName, "")) Then
                    Using Create As New SqlCommand("Create table PageHitsMonthlyUsage" & Common.TaskTableName & "( " & createquery & "", TopReportDBConnection)
                        Create.ExecuteNonQuery()
                    End Using

                End If
                ' Every column this web uses is added to _knownColumns, which WriteMonthlyPageHits
                ' uses to decide which table columns survive the cleanup.
                For Each scol As String In TableColumnsList
                    If Not (_knownColumns.Contains(scol)) Then
                        _knownColumns.Add(scol)
                    End If
                Next
                Dim TableColumnsListFromTableforAddingColumns As New List(Of String)
                ' Reads the table's current columns, so that months this web needs but earlier
                ' webs did not create can be added.
                Dim sqlquery As String = "SELECT  c.name 'Column Name'" & _
               " FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id" & _
               " LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id" & _
               " LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id" & _
               " WHERE c.object_id = OBJECT_ID('PageHitsMonthlyUsage" & Common.TaskTableName & "')"
                Using comd As New SqlCommand(sqlquery, TopReportDBConnection)
                    Using sdre As SqlDataReader = comd.ExecuteReader
                        While sdre.Read

                            TableColumnsListFromTableforAddingColumns.Add(sdre.GetString(0))

                        End While
                    End Using
                End Using


                ' Iterates over a copy because TableColumnsList may be modified inside the loop.
                Dim currentListOfColumns As New List(Of String)(TableColumnsList)
                For Each itemCol As String In currentListOfColumns
                    If Not (TableColumnsListFromTableforAddingColumns.Contains(itemCol)) Then

                        If Not (TableColumnsList.Contains(itemCol)) Then
                            TableColumnsList.Add(itemCol)
                        End If

                        ' New month columns are added as integers defaulting to 0, so rows copied
                        ' earlier read 0 for months they never had.
                        Dim AlterTable As New SqlCommand("Alter table PageHitsMonthlyUsage" & Common.TaskTableName & " add  [" & itemCol & "] integer default 0 null ", TopReportDBConnection)
                        AlterTable.ExecuteNonQuery()

                    End If
                Next

                Using bulkcopy As New SqlBulkCopy(TopReportDBConnection)

                    ' A timeout of 0 removes the time limit on the copy. The batch size equals the
                    ' row count, so the rows go in one batch.
                    bulkcopy.BulkCopyTimeout = 0
                    ' Columns are mapped by name, so only the columns in TableColumnsList are
                    ' written. The table's column order does not matter.
                    For Each scol As String In TableColumnsList
                        bulkcopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scol, scol))
                    Next

                    bulkcopy.BatchSize = workTable.Rows.Count
                    bulkcopy.DestinationTableName = "PageHitsMonthlyUsage" & Common.TaskTableName & ""

                    bulkcopy.WriteToServer(workTable)
                    bulkcopy.Close()
                End Using

                workTable.Rows.Clear()

                ' The same URL filter as the read removes exactly the records just aggregated. The
                ' delete comes after WriteToServer, so if the copy throws, the records stay in
                ' place for a later run.
                Using deletion As New SqlCommand("Delete from UsagePageHitsTable" & Common.TaskTableName & " where url = @Url or url like @UrlPrefix escape '\'  ", TopReportDBConnection)
                    deletion.Parameters.AddWithValue("@Url", LocalWebUrl)
                    deletion.Parameters.AddWithValue("@UrlPrefix", UrlsBelow(LocalWebUrl))
                    deletion.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' The error is logged with the web's URL and swallowed, so the caller carries on.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteMonthlyPageHitsInfoIntoDBUsingIISLog()", ex.Message & vbTab & CurrentWeb.Url)
        End Try

    End Sub
End Class
