' Builds two list hits reports for a SharePoint site: an overall one and a monthly usage one. Each
' report first loads usage settings. For IIS log based reporting, it starts two background
' delegate calls, one that fills the web URL list for the web application and one that works on
' the selected web, while page usage is gathered on the calling thread; it then waits for both
' calls. The URLs collected in Common.ListOfUrlToCalculateData are seeded into the database and
' walked according to _reportScope (1, 2 or 3) to write hits per web or per list. Both reports end
' by dropping a temp table named with Common.TaskTableName, and the monthly report also prunes and
' zeroes the columns of its result table.
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR

Partial Public Class AuditReportGenerator

    '''*******************************************************************************
    ''' Function:   GenerateListHitsReport()
    '''*******************************************************************************
    Private Sub GenerateListHitsReport()
        Try
            ReportProgress("Working on '" & _siteUrl & "'", 0)


            ' The settings are read into shared Common fields before anything else, because
            ' Common.IISLogBasedUsageReport decides both whether background work starts here and
            ' which writer WriteListHitsInfo picks later.
            CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)

            'Getting IISLogDirectoryLocalPath and CheckIISLogUsageSettings for IIS log based report

            If (ShouldCancelCollection() = True) Then
                Exit Sub
            End If
            ' The web application is looked up once from _siteUrl and used by both the
            ' URL-populating delegate and GetPageUsageInformation.
            Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))


            Dim operationSite As SPSite = Nothing
            ' When IIS log reporting is on but the log directories are not configured,
            ' operationSite stays Nothing and the CollectHitsForScope branch below is skipped as
            ' well, so the later steps use whatever Common.ListOfUrlToCalculateData already holds.
            If Common.IISLogBasedUsageReport = True Then

                Dim operationWeb As SPWeb = Nothing

                If Common.CheckIISLogUsageSettings() = True Then

                    Common.GReportName = "List Hits"
                    ' GReportName is set here before any use, but the not-configured message in
                    ' the Else branch logs whatever value GReportName held beforehand.
                    Common.GReportURL = _siteUrl

                    'Calculating all web URL List
                    Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(webApplication, Nothing, Nothing)

                    ' This web is handed to WebProcessor, which runs asynchronously; its site is
                    ' disposed after the EndInvoke calls further down.
                    operationSite = New SPSite(_siteUrl)
                    operationWeb = operationSite.OpenWeb()
                    'call list hit method inside SPsite
                    PendingResult = WebProcessor.BeginInvoke(operationWeb, Nothing, Nothing)

                    ' Page usage collection runs synchronously on this thread while both
                    ' background delegate calls may still be running, so the three pieces of work
                    ' overlap.
                    Dim pageUsageReport As New WebApplicationReportCategory2()
                    pageUsageReport.GetPageUsageInformation(webApplication, StatusUpdater, StatusUpdateSource)
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListHitsInformation()", "This report Report Name: " & Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")

                End If

            End If

            ' A cancel here returns before the EndInvoke calls below are reached.
            If (ShouldCancelCollection() = True) Then
                Exit Sub
            End If

            ' Reads the Title of _currentWeb, so that web must still be open at this point.
            ReportProgress("Retrieving details for '" & _currentWeb.Title & "'", 0)


            ' Only a started background call is ended.
            If operationSite IsNot Nothing Then
                'Ending the List Async operation
                WebProcessor.EndInvoke(PendingResult)
                'End Web App operation
                Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                ' By this point, the EndInvoke calls above have blocked until each background call
                ' finished and rethrown any exception from it into the outer Catch. This Dispose
                ' therefore runs only after WebProcessor has finished with the web opened from
                ' this site.
                operationSite.Dispose()
            ElseIf Not Common.IISLogBasedUsageReport Then
                ' Usage data starts no background call, so the webs in scope are listed here.
                CollectHitsForScope(_currentWeb)
            End If

            'Populate the URL list
            WriteListHitsInitialIntoDB(_currentWeb, Common.ListOfUrlToCalculateData)

            ' A cancel after the URL list has been seeded returns before the drop-table step at
            ' the end.
            If (ShouldCancelCollection() = True) Then
                Exit Sub
            End If

            'Call Write Database method
            If _reportScope = 1 Then
                Try
                    ' Reverse works in place on the shared list, so the order persists for any
                    ' later reader. For example, [a, b, c] becomes [c, b, a], and a second report
                    ' run would flip it back.
                    Common.ListOfUrlToCalculateData.Reverse()

                    For Each eachURL As String In Common.ListOfUrlToCalculateData
                        ' Each URL has its own Try, so a web that fails to open or enumerate is
                        ' logged and the loop moves on to the next URL.
                        Try
                            If (ShouldCancelCollection() = True) Then
                                Exit For
                            End If
                            ' In scope 1 EnumerateLists2 walks the subwebs itself, so it starts
                            ' only from the selected web; a subweb's URL would count it again.
                            If eachURL <> _currentWeb.Url Then Continue For
                            ' Both the SPSite and the SPWeb are created per URL and disposed at
                            ' End Using, so each web is released before the next one opens.
                            Using subSite As New SPSite(eachURL), subWeb As SPWeb = subSite.OpenWeb()
                                Dim allSubWebLists As SPListCollection = subWeb.Lists
                                EnumerateLists2(subWeb, allSubWebLists)
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1 loop", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1", ex.Message)
                End Try

            ElseIf _reportScope = 2 Then
                'Call Write Database method
                Try
                    ' In scope 2, every URL in the list is opened and its lists are enumerated.
                    ' Unlike scope 1, no URL is filtered out.
                    Common.ListOfUrlToCalculateData.Reverse()

                    For Each eachURL As String In Common.ListOfUrlToCalculateData
                        Try
                            If (ShouldCancelCollection() = True) Then
                                Exit For
                            End If
                            Using subSite As New SPSite(eachURL), subWeb As SPWeb = subSite.OpenWeb()
                                Dim allSubWebLists As SPListCollection = subWeb.Lists
                                EnumerateLists2(subWeb, allSubWebLists)
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2 loop", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2", ex.Message)
                End Try

            ElseIf _reportScope = 3 Then
                'Call Write Database method
                WriteListHitsInfo(_currentWeb, _currentList)
            End If

            'Drop temp table
            Using newConnection As SqlConnection = Data.OpenConnection(Common.AppDatabaseName)
                ' The temp table name is formed by appending Common.TaskTableName, so each task
                ' drops its own UsageListHitsTable copy. This step is reached only when no cancel
                ' check exited earlier.
                Using drop_table As New SqlCommand("Drop table UsageListHitsTable" & Common.TaskTableName & "", newConnection)
                    drop_table.ExecuteNonQuery()

                End Using
            End Using


        Catch ex As Exception
            ' Any failure in the steps above, including a rethrow from EndInvoke or the drop-table
            ' command, ends up here and is logged against the URL of _currentWeb.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListHitsInformation()", ex.Message, _currentWeb.Url)
        End Try
    End Sub

    '''*******************************************************************************
    ''' Function:   WriteListHitsInfo()
    '''*******************************************************************************
    Private Sub WriteListHitsInfo(ByVal web As SPWeb, ByVal list As SPList)
        Try
            ' Chooses the hit source for the single list from the flag that GetUsageReportSettings
            ' loaded: IIS log data or usage data.
            If Common.IISLogBasedUsageReport Then
                WriteListHitsFromIisLog(web, list)
            Else
                WriteListHitsFromUsageData(web, list)
            End If
        Catch ex As Exception
            ' Errors are swallowed here and logged with the web URL, so the caller continues to
            ' the drop-table step.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDB()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

    '''*******************************************************************************
    ''' Function:   GenerateMonthlyListHitsReport()
    ''' 
    ''' Writes the monthly list hits usage.
    '''*******************************************************************************
    Private Sub GenerateMonthlyListHitsReport(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing)
        Try
            ReportProgress("Working on '" & _siteUrl & "'", 0)
            'Getting IISLogDirectoryLocalPath and CheckIISLogUsageSettings for IIS log based report

            CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)

            ' The web parameter is disposed in the Finally block, so it is released even on this
            ' early return.
            If (ShouldCancelCollection() = True) Then
                Exit Sub
            End If
            Dim operationSite As SPSite = Nothing
            If Common.IISLogBasedUsageReport = True Then


                Dim operationWeb As SPWeb = Nothing
                If Common.CheckIISLogUsageSettings() = True Then

                    Common.GReportName = "List Hits - Monthly Usage"
                    Common.GReportURL = _siteUrl

                    ' Unlike the overall report, the web application is looked up only inside the
                    ' configured IIS branch, because nothing else in this method uses it.
                    Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))

                    'Calculating all web URL List

                    Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(webApplication, Nothing, Nothing)
                    operationSite = New SPSite(_siteUrl)
                    operationWeb = operationSite.OpenWeb()
                    'call list hit method inside SPsite
                    PendingResult = WebProcessor.BeginInvoke(operationWeb, Nothing, Nothing)

                    Dim pageUsageReport As New WebApplicationReportCategory2()
                    pageUsageReport.GetPageUsageInformation(webApplication, StatusUpdater, StatusUpdateSource)
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListHitsInformation()", "This report Report Name: " & Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")

                End If

            End If
            If (ShouldCancelCollection() = True) Then
                Exit Sub
            End If

            ' As in the overall report, both background calls are ended and the site they used is
            ' disposed only when they were actually started.
            If operationSite IsNot Nothing Then
                'Ending the List Async operation
                WebProcessor.EndInvoke(PendingResult)
                'End Web App operation
                Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                operationSite.Dispose()
            End If

            ' One connection is held open across seeding, schema pruning, null zeroing and the
            ' final drop.
            Using newConnection As SqlConnection = Data.OpenConnection(Common.AppDatabaseName)
                Dim columnListToKeep As List(Of String)

                'Populate the web URL list
                WriteListHitsInitialIntoDB(_currentWeb, Common.ListOfUrlToCalculateData)

                columnListToKeep = New List(Of String)()

                ' Scope 3 always takes this branch, whatever the template filter is. A filtered
                ' report in scope 1 or 2 goes to ProcessListTemplates in the Else branch.
                If _listTemplateFilter = "All" Or _reportScope = 3 Then   'Record if all webs selecetd as scope one web if reportLEvel is 3

                    'Now populate the table

                    If _reportScope = 1 Then
                        Try
                            Common.ListOfUrlToCalculateData.Reverse()

                            ' Here scope 1 writes every list of every URL, with no check against
                            ' _currentWeb.Url, so it behaves the same as scope 2.
                            For Each eachURL As String In Common.ListOfUrlToCalculateData
                                Try
                                    If (ShouldCancelCollection() = True) Then
                                        Exit For
                                    End If
                                    Using subSite As New SPSite(eachURL), subWeb As SPWeb = subSite.OpenWeb()
                                        Dim allSubWebLists As SPListCollection = subWeb.Lists

                                        For Each eachList As SPList In allSubWebLists
                                            WriteListHitsToDb(subWeb, eachList)
                                        Next
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1 loop", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1", ex.Message)
                        End Try

                    ElseIf _reportScope = 2 Then
                        Try
                            Common.ListOfUrlToCalculateData.Reverse()

                            For Each eachURL As String In Common.ListOfUrlToCalculateData
                                Try
                                    If (ShouldCancelCollection() = True) Then
                                        Exit For
                                    End If
                                    Using subSite As New SPSite(eachURL), subWeb As SPWeb = subSite.OpenWeb()
                                        Dim allSubWebLists As SPListCollection = subWeb.Lists

                                        For Each eachList As SPList In allSubWebLists
                                            WriteListHitsToDb(subWeb, eachList)
                                        Next
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2 loop", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2", ex.Message)
                        End Try

                    ElseIf _reportScope = 3 Then
                        Dim allSubWebLists As SPListCollection = web.Lists

                        ' Only _currentList is written; the web parameter serves as its host web.
                        WriteListHitsToDb(web, _currentList)
                    End If

                Else

                    If _reportScope = 1 Then
                        Try
                            Common.ListOfUrlToCalculateData.Reverse()

                            ' This loop has no cancel check, so a filtered scope 1 report visits
                            ' every URL even after a cancel request.
                            For Each eachURL As String In Common.ListOfUrlToCalculateData
                                Try

                                    Using subSite As New SPSite(eachURL), subWeb As SPWeb = subSite.OpenWeb()
                                        ProcessListTemplates(subWeb)
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1 loop list template", ex.Message)
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1", ex.Message)
                        End Try

                    ElseIf _reportScope = 2 Then
                        ' Filtered scope 2 processes only the web passed in, not the URL list.
                        ProcessListTemplates(web)
                    End If
                End If


                Dim columnArr As New List(Of String)
                ' Lists the column names of this task's ListHitsMonthlyUsage table. If the table
                ' does not exist, OBJECT_ID yields NULL and no rows return, so nothing is pruned
                ' below.
                Dim getColumnQuery As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                getColumnQuery &= "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                getColumnQuery &= "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                getColumnQuery &= "WHERE c.object_id = OBJECT_ID('ListHitsMonthlyUsage" & Common.TaskTableName & "')"

                Using cmd As New SqlCommand(getColumnQuery, newConnection)
                    Using readerColumn As SqlDataReader = cmd.ExecuteReader()
                        While readerColumn.Read()
                            columnArr.Add(readerColumn.GetString(0))
                        End While
                    End Using
                End Using

                'Find the columns that are not in the column list
                Dim deleteColumnList As New List(Of String)
                ' The loop runs over this copy because it removes items from columnArr, and
                ' changing a list while enumerating it would throw. For example, with columns [Web
                ' URL, Web Title, List URL, List Name, X, Y] and a ColumnNames set that lacks Y, Y
                ' goes to deleteColumnList and columnArr keeps the other five.
                Dim storeArrValue As New List(Of String)(columnArr)

                For Each eachColumn As String In storeArrValue
                    ' A column is dropped exactly when ColumnNames lacks its name, so the four
                    ' fixed text columns must be in ColumnNames to survive.
                    If ColumnNames.Contains(eachColumn) = False Then
                        deleteColumnList.Add(eachColumn)
                        columnArr.Remove(eachColumn)
                    End If
                Next

                'Delete the columns that are not in the column list
                If deleteColumnList.Count > 0 Then
                    For Each eachColumn As String In deleteColumnList

                        Dim queryGetDeafultConstraint As String = String.Empty
                        ' SQL Server refuses to drop a column that still has a default constraint,
                        ' so the constraint names for this column and table are looked up first.
                        queryGetDeafultConstraint = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        queryGetDeafultConstraint &= " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        queryGetDeafultConstraint &= " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        queryGetDeafultConstraint &= " where c.Name = @ColumnName AND t.name = @TableName"

                        Using cmd As New SqlCommand(queryGetDeafultConstraint, newConnection)
                            cmd.Parameters.AddWithValue("@ColumnName", eachColumn)
                            cmd.Parameters.AddWithValue("@TableName", "ListHitsMonthlyUsage" & Common.TaskTableName)
                            Using readerColumn As SqlDataReader = cmd.ExecuteReader()
                                If readerColumn.HasRows Then
                                    While readerColumn.Read()
                                        ' The drop runs on a second connection because
                                        ' newConnection still has this reader open while the rows
                                        ' are read.
                                        Using newConnection2 As SqlConnection = Data.OpenConnection(Common.AppDatabaseName)
                                            ' Both the constraint name and the column name are
                                            ' bracket-quoted, with any closing bracket doubled, so
                                            ' names containing spaces or brackets stay a single
                                            ' identifier.
                                            Using removeConstraint As New SqlCommand("ALTER TABLE [ListHitsMonthlyUsage" & Common.TaskTableName & "] DROP CONSTRAINT [" & readerColumn.GetString(0).Replace("]", "]]") & "]  ", newConnection2)
                                                removeConstraint.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        ' The column is dropped only after all of its default constraints have
                        ' been removed above.
                        Using query As New SqlCommand("Alter table ListHitsMonthlyUsage" & Common.TaskTableName & " drop column [" & eachColumn.Replace("]", "]]") & "]  ", newConnection)
                            query.ExecuteNonQuery()
                        End Using

                    Next

                End If

                'Remove the fixed columns from the list
                columnArr.Remove("Web URL")
                ' After these removals, columnArr holds only the kept non-fixed columns. Only
                ' those are zeroed and passed on, so the four text columns keep their values.
                ' Remove just returns False if a fixed name is missing.
                columnArr.Remove("Web Title")
                columnArr.Remove("List URL")
                columnArr.Remove("List Name")

                'Set the NULL values of the columns to zero
                CommonFunctions.UpdateTableNullValuesToZero(newConnection, columnArr, "ListHitsMonthlyUsage" & Common.TaskTableName)

                'Call Common function to UpdateGrandTotal
                CommonFunctions.CalculateColumnSum("ListHitsMonthlyUsage" & Common.TaskTableName)

                'Drop temp table
                Using drop_table As New SqlCommand("Drop table UsageListHitsTable" & Common.TaskTableName & " ", newConnection)
                    ' The temp table is dropped last, after the result table has been pruned,
                    ' zeroed and summed.
                    drop_table.ExecuteNonQuery()
                End Using

            End Using

        Catch ex As Exception
            ' The Catch runs before the Finally, so web.Url can still be read here before the web
            ' is disposed.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsMonthlyInfoIntoDB()", ex.Message & vbTab & web.Url)
        Finally
            ' The web passed in is disposed on every path out of this method, including cancels
            ' and errors, so the caller must not use it afterwards.
            web.Dispose()
        End Try
    End Sub


End Class
