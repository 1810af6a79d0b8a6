' Recomputes two hit-count columns on the audit table named by _tableName over _connection. It
' first sets [Visit Count] and [Total Visit Count] to NULL on every row, then fills them from
' GROUP BY counts chosen by ReportGroupByField. Each branch runs two passes: a coarse grouping
' whose count goes into [Total Visit Count] on every row sharing that key, then a finer grouping
' whose count goes into [Visit Count]. Reads come back from OpenQuery as DataTables and each
' grouped row drives one UPDATE through ExecuteQuery. Errors never propagate; they are read from
' Err after each call and logged.
Imports Pelvera.PELMEDOR.Data
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.Text
Imports System.Data.SqlClient

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    ' Gets the visits count
    Public Sub UpdateVisitCounts()
        ' With this in force, an exception from any call resumes at the next statement, so
        ' failures show only through Err.Number and the sub always returns normally, even if every
        ' query fails.
        On Error Resume Next

        Err.Clear()
        Dim rsTemp As DataTable, rsTitle As DataTable, rsItemUrl As DataTable
        Dim strSQL As String
        Dim drRows As DataRowCollection
        Dim drRow As DataRow
        Dim rowItemTitle As DataRowCollection
        Dim rowTitle As DataRow
        Dim rowItemURL As DataRowCollection
        Dim rowURL As DataRow

        'Update([Visit Count], [Total Visit Count]) SET as NULL to avoid cumulative values 
        strSQL = "UPDATE " & _tableName & " SET [Visit Count] = null"
        Err.Clear()
        ExecuteQuery(strSQL, _connection, "")

        ' Resetting first also matters for rows the loops below skip (NULL date or user, empty
        ' name or URL) or whose UPDATE fails: they end up NULL instead of keeping a count from an
        ' earlier run. Errors from these two resets are not checked.
        strSQL = "UPDATE " & _tableName & " SET [Total Visit Count] = null"
        Err.Clear()
        ExecuteQuery(strSQL, _connection, "")

        strSQL = ""
        ' Any value other than the three listed, including an empty one, falls to Case Else, which
        ' groups by [Item URL].
        Select Case ReportGroupByField
            Case "Visited Date"
                '   Changed Order By [Visited Date] to Group By [Visited Date]                        

                strSQL = "Select [Visited Date], count([Visited Date]) as DatewiseHits from " & _tableName & " Group By [Visited Date]"

                Err.Clear()
                rsTemp = OpenQuery(strSQL, _connection, "", False)
                ' A failed open is logged and only this pass is skipped; the second pass below
                ' still runs.
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsTemp Is Nothing) Then
                    If rsTemp.Rows.Count > 0 Then
                        drRows = rsTemp.Rows
                        For Each drRow In drRows
                            ' A NULL date group gets no update, so those rows keep the NULLs set
                            ' above; count([Visited Date]) ignores NULLs, so that group would
                            ' report 0 anyway.
                            If Not IsDBNull(drRow("Visited Date")) Then
                                ' Example: three rows share one date, two with Item URL A and one
                                ' with B. This pass writes 3 into [Total Visit Count] on all three
                                ' rows, and the second pass writes 2 into [Visit Count] on the A
                                ' rows and 1 on the B row.
                                strSQL = "UPDATE " & _tableName & " SET [Total Visit Count] = " & drRow("DatewiseHits") & " WHERE [Visited Date] = '" & drRow("Visited Date") & "'"
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "GetListItemsVisitsCount(Visited Date1)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                If Not (rsTemp Is Nothing) Then
                    ' Clearing before reuse means that if the next OpenQuery throws and the
                    ' assignment is skipped, rsTemp is Nothing rather than still holding this
                    ' pass's rows.
                    rsTemp = Nothing
                End If

                ' Same date grouping refined by [Item URL]; since both passes group by date, when
                ' both succeed a row's Visit Count never exceeds its Total Visit Count.
                strSQL = "Select [Item URL],[Visited Date], count([Visited Date]) as DatewiseHits from " & _tableName & " Group By [Visited Date],[Item URL]"

                Err.Clear()
                rsTemp = OpenQuery(strSQL, _connection, "", False)

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsTemp Is Nothing) Then
                    If rsTemp.Rows.Count > 0 Then
                        drRows = rsTemp.Rows
                        For Each drRow In drRows
                            If Not IsDBNull(drRow("Visited Date")) Then
                                ' The URL goes through StringFormat.Quotes, while the date is
                                ' inserted in its default string form between single quotes.
                                strSQL = "UPDATE " & _tableName & " SET [Visit Count] = " & drRow("DatewiseHits") & " WHERE [Visited Date] = '" & drRow("Visited Date") & "' and [Item URL] =  " & StringFormat.Quotes(drRow("Item URL"))
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "GetListItemsVisitsCount(Visited date2)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If

                If Not (rsTemp Is Nothing) Then
                    rsTemp = Nothing
                End If
            Case "Visited By"
                ' Per-user totals: count([Visited By]) counts all of that user's rows across every
                ' item.
                strSQL = "Select [Visited By], count([Visited By]) as UserwiseHits from " & _tableName & " Group By [Visited By]"

                Err.Clear()
                rsTemp = OpenQuery(strSQL, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsTemp Is Nothing) Then
                    If rsTemp.Rows.Count > 0 Then
                        drRows = rsTemp.Rows
                        For Each drRow In drRows
                            If Not IsDBNull(drRow("Visited By")) Then
                                ' Doubling apostrophes keeps a user name that contains one from
                                ' ending the SQL string literal early.
                                strSQL = "UPDATE " & _tableName & " SET [Total Visit Count] = " & drRow("UserwiseHits") & " WHERE [Visited By] = '" & drRow("Visited By").ToString.Replace("'", "''") & "'"
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "GetListItemsVisitsCount(Visited by1)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                If Not (rsTemp Is Nothing) Then
                    rsTemp = Nothing
                End If

                ' Finer pass: counts per user and [Item URL] pair, written to [Visit Count] on the
                ' rows matching both.
                strSQL = "Select [Item URL], [Visited By], count([Visited By]) as UserwiseHits from " & _tableName & " Group By [Visited By], [Item URL]"

                Err.Clear()
                rsTemp = OpenQuery(strSQL, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsTemp Is Nothing) Then
                    If rsTemp.Rows.Count > 0 Then
                        drRows = rsTemp.Rows
                        For Each drRow In drRows
                            If Not IsDBNull(drRow("Visited By")) Then
                                strSQL = "UPDATE " & _tableName & " SET [Visit Count] = " & drRow("UserwiseHits") & " WHERE [Visited By] = '" & drRow("Visited By").ToString.Replace("'", "''") & "' and [Item URL] = " & StringFormat.Quotes(drRow("Item URL"))
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "GetListItemsVisitsCount(Visited by2)")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                If Not (rsTemp Is Nothing) Then
                    rsTemp = Nothing
                End If
            Case "Item Name"
                '14/02/2007 - Grouping Item name by url
                strSQL = "Select [Item URL],[Item Name], count([Item Name]) as TitleHits from " & _tableName & " Group By [Item Name],[Item URL]"

                Err.Clear()
                rsTitle = OpenQuery(strSQL, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsTitle Is Nothing) Then
                    If rsTitle.Rows.Count > 0 Then
                        rowItemTitle = rsTitle.Rows
                        For Each rowTitle In rowItemTitle
                            ' ToString turns DBNull into an empty string, so both NULL and empty
                            ' names are skipped and keep NULL counts.
                            If rowTitle("Item Name").ToString <> "" Then
                                strSQL = "UPDATE " & _tableName & " SET [Total Visit Count] = " & rowTitle("TitleHits") & " WHERE [Item Name] = " & StringFormat.Quotes(rowTitle("Item Name")) & " and [Item URL] = " & StringFormat.Quotes(rowTitle("Item URL"))
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                If Not (rsTitle Is Nothing) Then
                    rsTitle = Nothing
                End If

                ' This pass keys on [Item Visit URL] instead of [Item URL], so it is not nested
                ' inside the total's grouping; a row's Visit Count here is not bounded by its
                ' Total Visit Count.
                strSQL = "Select [Item Name],[Item Visit URL], count([Item Visit URL]) as TitleHits from " & _tableName & " Group By [Item Name],[Item Visit URL]"

                Err.Clear()
                rsTitle = OpenQuery(strSQL, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsTitle Is Nothing) Then
                    If rsTitle.Rows.Count > 0 Then
                        rowItemTitle = rsTitle.Rows
                        For Each rowTitle In rowItemTitle
                            ' Same skip rule as the total pass: NULL or empty names get no [Visit
                            ' Count].
                            If rowTitle("Item Name").ToString <> "" Then
                                strSQL = "UPDATE " & _tableName & " SET [Visit Count] = " & rowTitle("TitleHits") & " WHERE [Item Name] =" & StringFormat.Quotes(rowTitle("Item Name")) & " and [Item Visit URL] =" & StringFormat.Quotes(rowTitle("Item Visit URL"))
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                If Not (rsTitle Is Nothing) Then
                    rsTitle = Nothing
                End If

            Case Else
                ' Default grouping: every row with the same [Item URL] receives that URL's row
                ' count as its total.
                strSQL = "Select [Item URL], count([Item URL]) as Hits from " & _tableName & " Group By [Item URL]"

                Err.Clear()
                rsItemUrl = OpenQuery(strSQL, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsItemUrl Is Nothing) Then
                    If rsItemUrl.Rows.Count > 0 Then
                        rowItemURL = rsItemUrl.Rows
                        For Each rowURL In rowItemURL
                            ' NULL and empty URLs are skipped, so those rows keep the NULL total
                            ' set at the start.
                            If rowURL("Item URL").ToString <> "" Then
                                strSQL = "UPDATE " & _tableName & " SET [Total Visit Count] = " & rowURL("Hits") & " WHERE [Item URL] =" & StringFormat.Quotes(rowURL("Item URL"))
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                If Not (rsItemUrl Is Nothing) Then
                    rsItemUrl = Nothing
                End If

                ' Finer pass over [Item URL] and [Item Visit URL] pairs, written to [Visit Count];
                ' because it is nested inside the total's grouping, each count is at most the
                ' URL's total.
                strSQL = "Select [Item URL],[Item Visit URL], count([Item Visit URL]) as Hits from " & _tableName & " Group By [Item URL],[Item Visit URL]"

                Err.Clear()
                rsItemUrl = OpenQuery(strSQL, _connection, "", False)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                ElseIf Not (rsItemUrl Is Nothing) Then
                    If rsItemUrl.Rows.Count > 0 Then
                        rowItemURL = rsItemUrl.Rows
                        For Each rowURL In rowItemURL
                            ' Only [Item URL] is tested for emptiness here; [Item Visit URL] is
                            ' passed to StringFormat.Quotes as it comes from the grouped row.
                            If rowURL("Item URL").ToString <> "" Then
                                strSQL = "UPDATE " & _tableName & " SET [Visit Count] = " & rowURL("Hits") & " WHERE [Item Visit URL] =" & StringFormat.Quotes(rowURL("Item Visit URL")) & " and [Item URL] = " & StringFormat.Quotes(rowURL("Item URL"))

                                ' Cleared right before the call so the check after it reflects
                                ' only this UPDATE and not an error left from an earlier row or
                                ' pass.
                                Err.Clear()
                                ExecuteQuery(strSQL, _connection, "")
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strSQL)
                                End If
                            End If
                            strSQL = ""
                        Next
                    End If
                End If
                ' Final release of the last result table before the sub returns.
                If Not (rsItemUrl Is Nothing) Then
                    rsItemUrl = Nothing
                End If
        End Select
    End Sub
End Class
