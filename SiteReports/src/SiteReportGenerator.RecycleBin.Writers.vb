' Writers moved out of SiteReportGenerator.RecycleBin.vb (Recycle Bin Summary).
' SiteUsageReports builds them into its SiteUsageReporter; SiteReports' copy of the class is not built.
Partial Public Class SiteUsageReporter

    ''' <summary>
    ''' Writes the deleted item information into DB
    ''' </summary>
    ''' <param name="web">Reference object for the web in which we need to find the deleted items</param>
    ''' <remarks></remarks>
    Private Sub WriteRecycleBinSummaryToDb(ByVal web As SPWeb)
        ' Errors are logged and skipped, so a bad item does not stop the remaining items or
        ' subwebs.
        On Error GoTo ErrorHandler
        If Not (web Is Nothing) Then
            If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then
                'lets make a recycle bin object for this web
                Dim recycleBinItems As SPRecycleBinItemCollection = web.Site.RecycleBin
                Dim totalsize As Double = 0
                Dim separator As New List(Of String)

                'this is done because the number of items value for the table will get its value once we have traversed through the entire recycle bin
                Dim items_count As Integer = 0

                'write for a specific web only
                'we need to count what the total number of deleted items is, just like in UI => recyclebin
                For Each rbitem As SPRecycleBinItem In recycleBinItems
                    If web.Url = rbitem.Web.Url Then
                        ' Second-stage items are left out of both the count and the rows, so each
                        ' row's count matches the number of rows written for this web.
                        If rbitem.ItemState <> SPRecycleBinItemState.SecondStageRecycleBin Then
                            items_count = items_count + 1
                        End If
                    End If
                Next

                Dim isrecordentered As Boolean = False
                ' Rows are built for every first-stage item, but only rows whose web URL matches
                ' this web are added to the table.
                For Each iteminrecyclebin As SPRecycleBinItem In recycleBinItems
                    If iteminrecyclebin.ItemState <> SPRecycleBinItemState.SecondStageRecycleBin Then
                        Dim rowItem1 As DataRow = _reportTable.NewRow
                        rowItem1("Web URL") = iteminrecyclebin.Web.Url
                        rowItem1("Web Title") = iteminrecyclebin.Web.Title
                        rowItem1("ID") = iteminrecyclebin.ID.ToString()
                        'notice that in the UI the number of items for each recycle bin item
                        'is the count of the number of deleted items in that web
                        rowItem1("Number of Items") = items_count
                        rowItem1("Item Name") = iteminrecyclebin.Title
                        rowItem1("Item Type") = iteminrecyclebin.ItemType.ToString()
                        rowItem1("Original Location") = iteminrecyclebin.DirName
                        ' Deleted dates are stored in the local time of the machine running the
                        ' report.
                        rowItem1("Deleted Date") = iteminrecyclebin.DeletedDate.ToLocalTime()
                        rowItem1("Deleted By") = iteminrecyclebin.DeletedByName
                        rowItem1("Deleted By ID") = iteminrecyclebin.DeletedBy.ID.ToString()
                        rowItem1("Deleted By Email") = iteminrecyclebin.DeletedByEmail.ToString()
                        rowItem1("Created By") = iteminrecyclebin.AuthorName.ToString()
                        rowItem1("Created By ID") = iteminrecyclebin.Author.ID.ToString()
                        rowItem1("Created By Email") = iteminrecyclebin.AuthorEmail.ToString()
                        ' Size is stored as a formatted display string, not as a number.
                        rowItem1("Size") = Utilities.SPUtility.FormatSize(iteminrecyclebin.Size)
                        'this we need to add only if the rbitems.web.url is the same as web.url
                        If (web.Url = iteminrecyclebin.Web.Url) Then
                            _reportTable.Rows.Add(rowItem1)
                        End If
                        If Not (rowItem1 Is Nothing) Then
                            rowItem1 = Nothing
                        End If
                        ' Each row is written as soon as it is added. Clearing the rows afterwards
                        ' keeps the table down to the pending row. When nothing was added, Update
                        ' writes nothing.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()

                        ' The status is updated only once per web, on its first first-stage item.
                        If isrecordentered = False Then
                            UpdateStatus("Retrieving Recycle Bin Summary information for '" & IIf(web.Title.ToString <> "", web.Title, web.Url) & "'", 0)
                            isrecordentered = True
                        End If
                    End If
                Next
                ' Scopes 1 and 2 recurse into every subweb the current user can see.
                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim oSubWebs As SPWebCollection = web.GetSubwebsForCurrentUser
                    Dim oSubWeb As SPWeb
                    'retrieve all the webs
                    For Each oSubWeb In oSubWebs
                        ' An abort stops the recursion at this level.
                        If SPCheckAbort() Then Exit Sub
                        CheckSitePermissions(oSubWeb)

                        WriteRecycleBinSummaryToDb(oSubWeb)
                    Next
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ' Resume Next continues with the statement after the failing one.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteRecycleBinSummaryInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
End Class
