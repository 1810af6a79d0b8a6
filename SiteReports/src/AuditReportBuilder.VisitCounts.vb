' Recomputes two visit-count columns stored on the rows of the report table named by _tableName,
' grouping by whichever field Pelvera.PELMEDOR.Data.ReportGroupByField names. Both columns are
' first set to null. A grouped count is then read and written back to every matching row with an
' UPDATE. [Total Visit Count] gets the count for the group key alone, and [Visit Count] gets the
' count for the key paired with a URL column. Errors never stop the routine; each failed read or
' update is written to ErrorLog.ActiveErrorLogWriter and processing moves on.
Imports Pelvera.Office.Application.Logging
Imports System.Data.SqlClient
Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Uses the shared _tableName and _connection fields. It issues two blanking UPDATEs, then two
    ''' SELECT/UPDATE passes for the chosen grouping, so its cost grows with the number of distinct
    ''' groups.
    ''' </summary>
    Public Sub RefreshVisitCounts()
        ' With Resume Next, a failing statement is skipped instead of raised. Each call below is
        ' therefore preceded by Err.Clear so that Err.Number reflects only that one call.
        On Error Resume Next
        Err.Clear()

        Dim rsCount As DataTable
        Dim rsPageCount As DataTable
        Dim rsUserWise As DataTable
        Dim rsPageWise As DataTable

        Dim sSelQuery As String
        Dim sUpdatequery As String
        ' Blanking both columns first means a row that no later UPDATE matches ends up null rather
        ' than keeping a stale count. Such rows include those whose group key is null, or rows
        ' under a grouping different from the last run.
        sUpdatequery = "UPDATE " & _tableName & " SET [Visit Count] = null"
        Err.Clear()
        Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "")

        sUpdatequery = "UPDATE " & _tableName & " SET [Total Visit Count] = null"
        Err.Clear()
        Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "")

        sUpdatequery = ""

        ' Each branch runs two passes in the same pattern. The first sets the group total, and the
        ' second sets the finer count keyed by group plus URL. Any unlisted value falls to Case
        ' Else, which groups by [Item URL].
        Select Case Pelvera.PELMEDOR.Data.ReportGroupByField

            Case "Visited Date"
                ' COUNT on a column skips nulls, so a group whose date is null gets a count of 0.
                ' That group is filtered out below.
                sSelQuery = "Select [Visited Date], count([Visited Date]) as DatewiseHits from " & _tableName & " Group By [Visited Date]"
                Err.Clear()
                rsCount = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                ' A non-zero Err here means OpenQuery failed. The pass is logged and skipped, and
                ' control continues at the UnSet cleanup.
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    ' A missing table jumps straight to cleanup instead of touching Rows, so the
                    ' second pass still runs.
                    If rsCount Is Nothing Then GoTo UnSet
                    If rsCount.Rows.Count > 0 Then
                        For Each rsItem As DataRow In rsCount.Rows
                            If Not IsDBNull(rsItem("Visited Date")) Then
                                ' Example: with four rows, three dated D1 (URLs A, A, B) and one
                                ' dated D2, every D1 row gets 3 and the D2 row gets 1. The date is
                                ' quoted by doubling any single quote inside it.
                                sUpdatequery = "UPDATE " & _tableName & " SET [Total Visit Count] = " & rsItem("DatewiseHits") & " WHERE [Visited Date] = " & "'" & Replace(rsItem("Visited Date") & "", "'", "''") & "'"
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "GetListItemsVisitsCount(Visited Date1)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            ' Cleared after each row so the next row's error log never shows a
                            ' previous statement.
                            sUpdatequery = ""
                        Next
                    End If
                End If
UnSet:
                ' Dropping the reference before the next OpenQuery matters under Resume Next. If
                ' that call fails, the assignment is skipped, so the variable could otherwise
                ' still hold this finished table.
                If Not rsCount Is Nothing Then rsCount = Nothing
                ' Groups by date and URL together, so each row's [Visit Count] is the number of
                ' rows sharing both its date and its [Item URL].
                sSelQuery = "Select [Item URL],[Visited Date], count([Visited Date]) as DatewiseHits from " & _tableName & " Group By [Visited Date],[Item URL]"
                Err.Clear()
                rsPageCount = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsPageCount Is Nothing Then GoTo UnSet1
                    If rsPageCount.Rows.Count > 0 Then
                        For Each rsPageItem As DataRow In rsPageCount.Rows
                            If Not IsDBNull(rsPageItem("Visited Date")) Then
                                ' Continuing the example: the two D1/A rows get 2, the D1/B row
                                ' gets 1 and the D2 row gets 1. The URL is passed through
                                ' StringFormat.Quotes instead of the inline quote doubling used
                                ' for the date.
                                sUpdatequery = "UPDATE " & _tableName & " SET [Visit Count] = " & rsPageItem("DatewiseHits") & " WHERE [Visited Date] = " & "'" & Replace(rsPageItem("Visited Date") & "", "'", "''") & "'" & " and [Item URL] =  " & Pelvera.Office.Application.Text.StringFormat.Quotes(rsPageItem("Item URL"))
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "GetListItemsVisitsCount(Visited date2)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
UnSet1:
                If Not rsPageCount Is Nothing Then rsPageCount = Nothing

            Case "Visited By"
                ' Per-user totals. As with dates, a null [Visited By] group counts 0 and is
                ' skipped by the IsDBNull test.
                sSelQuery = "Select [Visited By], count([Visited By]) as UserwiseHits from " & _tableName & " Group By [Visited By]"
                Err.Clear()
                rsUserWise = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsUserWise Is Nothing Then GoTo UnDim
                    If rsUserWise.Rows.Count > 0 Then
                        For Each rsUserItem As DataRow In rsUserWise.Rows
                            If Not IsDBNull(rsUserItem("Visited By")) Then
                                ' Every row for a user receives that user's total number of rows,
                                ' whatever item they visited.
                                sUpdatequery = "UPDATE " & _tableName & " SET [Total Visit Count] = " & rsUserItem("UserwiseHits") & " WHERE [Visited By] = " & "'" & Replace(rsUserItem("Visited By") & "", "'", "''") & "'"
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "GetListItemsVisitsCount(Visited by1)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
UnDim:
                ' rsUserWise is reused for the second query. Clearing it here keeps a failed
                ' OpenQuery from leaving the first table in place.
                If Not rsUserWise Is Nothing Then rsUserWise = Nothing

                ' The second pass counts rows per user and [Item URL] pair.
                sSelQuery = "Select [Item URL], [Visited By], count([Visited By]) as UserwiseHits from " & _tableName & " Group By [Visited By], [Item URL]"
                Err.Clear()

                rsUserWise = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsUserWise Is Nothing Then GoTo UnDim1
                    If rsUserWise.Rows.Count > 0 Then
                        For Each rsUserItem As DataRow In rsUserWise.Rows
                            If Not IsDBNull(rsUserItem("Visited By")) Then
                                ' Both the user name and the URL must match, so a user who visited
                                ' A twice and B once gets 2 on the A rows and 1 on the B row.
                                sUpdatequery = "UPDATE " & _tableName & " SET [Visit Count] = " & rsUserItem("UserwiseHits") & " WHERE [Visited By] = " & "'" & Replace(rsUserItem("Visited By") & "", "'", "''") & "'" & " and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(rsUserItem("Item URL"))
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "GetListItemsVisitsCount(Visited by2)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
UnDim1:
                If Not rsUserWise Is Nothing Then rsUserWise = Nothing

            Case "Item Name"
                ' Here the total is keyed by name and [Item URL] together, not by name alone.
                ' Items sharing a name but with different URLs therefore keep separate totals.
                sSelQuery = "Select [Item URL],[Item Name], count([Item Name]) as TitleHits from " & _tableName & " Group By [Item Name],[Item URL]"
                Err.Clear()
                rsPageWise = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsPageWise Is Nothing Then GoTo Undim2
                    If rsPageWise.Rows.Count > 0 Then
                        For Each rsPageItem As DataRow In rsPageWise.Rows
                            ' Comparing ToString with an empty string rejects both null and blank
                            ' names, unlike the IsDBNull checks in the other branches.
                            If rsPageItem("Item Name").ToString <> "" Then
                                sUpdatequery = "UPDATE " & _tableName & " SET [Total Visit Count] = " & rsPageItem("TitleHits") & " WHERE [Item Name] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(rsPageItem("Item Name")) & " and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(rsPageItem("Item URL"))
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
Undim2:
                If Not rsPageWise Is Nothing Then rsPageWise = Nothing

                ' The finer count pairs the name with [Item Visit URL] rather than [Item URL].
                sSelQuery = "Select [Item Name],[Item Visit URL], count([Item Visit URL]) as TitleHits from " & _tableName & " Group By [Item Name],[Item Visit URL]"
                Err.Clear()
                rsPageWise = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsPageWise Is Nothing Then GoTo Undim3
                    If rsPageWise.Rows.Count > 0 Then
                        For Each rsPageItem As DataRow In rsPageWise.Rows
                            If rsPageItem("Item Name").ToString <> "" Then
                                ' Rows are matched by name and [Item Visit URL] only, so [Item
                                ' URL] plays no part in this count.
                                sUpdatequery = "UPDATE " & _tableName & " SET [Visit Count] = " & rsPageItem("TitleHits") & " WHERE [Item Name] =" & Pelvera.Office.Application.Text.StringFormat.Quotes(rsPageItem("Item Name")) & " and [Item Visit URL] =" & Pelvera.Office.Application.Text.StringFormat.Quotes(rsPageItem("Item Visit URL"))
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
Undim3:
                If Not rsPageWise Is Nothing Then rsPageWise = Nothing

            Case Else

                ' The default grouping uses [Item URL] as the key. Rows whose [Item URL] is null
                ' or empty are skipped below, so they keep the null set at the start.
                sSelQuery = "Select [Item URL], count([Item URL]) as Hits from " & _tableName & " Group By [Item URL]"
                Err.Clear()
                rsCount = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsCount Is Nothing Then GoTo UnSetPage
                    If rsCount.Rows.Count > 0 Then
                        For Each rsItem As DataRow In rsCount.Rows
                            If rsItem("Item URL").ToString <> "" Then
                                ' Every row with this [Item URL] gets the total number of rows for
                                ' it.
                                sUpdatequery = "UPDATE " & _tableName & " SET [Total Visit Count] = " & rsItem("Hits") & " WHERE [Item URL] =" & Pelvera.Office.Application.Text.StringFormat.Quotes(rsItem("Item URL"))
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
UnSetPage:
                If Not rsCount Is Nothing Then rsCount = Nothing
                ' Counts rows per [Item URL] and [Item Visit URL] pair. Because COUNT skips nulls,
                ' a pair whose [Item Visit URL] is null yields 0.
                sSelQuery = "Select [Item URL],[Item Visit URL], count([Item Visit URL]) as Hits from " & _tableName & " Group By [Item URL],[Item Visit URL]"
                Err.Clear()
                rsCount = Pelvera.PELMEDOR.Data.OpenQuery(sSelQuery, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If rsCount Is Nothing Then GoTo UnSetpagestd
                    If rsCount.Rows.Count > 0 Then
                        For Each rsItem As DataRow In rsCount.Rows
                            ' Only [Item URL] is tested for emptiness. [Item Visit URL] is passed
                            ' through StringFormat.Quotes as read.
                            If rsItem("Item URL").ToString <> "" Then
                                sUpdatequery = "UPDATE " & _tableName & " SET [Visit Count] = " & rsItem("Hits") & " WHERE [Item Visit URL] =" & Pelvera.Office.Application.Text.StringFormat.Quotes(rsItem("Item Visit URL")) & " and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(rsItem("Item URL"))
                                Err.Clear()
                                Pelvera.PELMEDOR.Data.ExecuteQuery(sUpdatequery, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & sUpdatequery)
                                End If
                            End If
                            sUpdatequery = ""
                        Next
                    End If
                End If
' Labels are not case-sensitive in Visual Basic, so the earlier GoTo UnSetpagestd lands here.
UnSetpageStd:
                If Not rsCount Is Nothing Then rsCount = Nothing
        End Select
    End Sub

End Class
