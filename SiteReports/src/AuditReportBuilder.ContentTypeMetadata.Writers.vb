' Writer moved out of AuditReportBuilder.VersionsAndWorkflows.vb (List Item Metadata by content type).
' SiteUsageReports builds it into its AuditReportGenerator; SiteReports' copy of the class is not built.
Partial Public Class AuditReportGenerator

    ''' <summary>
    ''' Adds one row to _reportTable for each item of spList whose formatted ContentType value
    ''' equals _contentTypeName, ignoring case. It then passes that item's versions to
    ''' GetVersionHistoryDetails2. After all items, it passes the root folder's subfolders to
    ''' ExportFolderItems. The web and list columns come from the _web and _list fields, not from
    ''' the spWeb and spList arguments. The values of oFieldList fill the columns from index 6
    ''' onward in list order, so the table's column order must follow oFieldList.
    ''' </summary>
    Private Sub WriteContentTypeMetadata(ByVal spWeb As SPWeb, ByVal spList As SPList, ByVal oFieldList As List(Of String))
        ' Errors do not stop the loop. readStage selects which errors go unlogged, and
        ' execution resumes at the statement after the failing one.
        On Error GoTo ErrHandler
        Dim intCell, readStage As Integer
        Dim oSPQuery As SPQuery = New SPQuery()
        Dim spSubFolders As SPFolderCollection = spList.RootFolder.SubFolders
        Dim baseType = spList.BaseType
        ' Scope=Recursive makes GetItems return items inside subfolders as well as those at the
        ' root. The OrderBy on FileLeafRef sorts them by file or folder name.
        oSPQuery.ViewAttributes = "Scope=""Recursive"""
        oSPQuery.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
        oSPQuery.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
        Dim cellValue As String = ""
        Dim spListItems As SPListItemCollection = spList.GetItems(oSPQuery)
        If Not spListItems Is Nothing Then
            Dim spListItem As Microsoft.SharePoint.SPListItem = Nothing
            Dim statusShown = False
            For Each spLstItem As SPListItem In spListItems
                ' The kill check runs before each item. When it is set, the loop stops, but the
                ' subfolder export after the loop still runs.
                If (ThreadKill_CurrentThread()) Then
                    Exit For
                End If
                Dim oDataRow As DataRow = _reportTable.NewRow
                ' Columns 0 to 5 hold the six fixed identity columns set below, so field values
                ' start at index 6. For example, the third name in oFieldList lands in column 8.
                Dim iCount As Integer = 6
                ' Items of any other content type produce no row. The DataRow from NewRow is
                ' simply never added to the table.
                If String.Equals(spLstItem.GetFormattedValue("ContentType"), _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                    'Folder or item
                    cellValue = ""
                    oDataRow("Web URL") = _web.Url
                    oDataRow("Web Title") = _web.Title
                    oDataRow("List URL") = _list.RootFolder.ServerRelativeUrl
                    oDataRow("List Name") = _list.Title
                    oDataRow("Item URL") = spLstItem.Url
                    oDataRow("Item Name") = spLstItem.Name
                    For Each strFieldName As String In oFieldList
                        ' The name returned by GetFieldDisplayName is the key used to look up the
                        ' field's type and schema. The item value itself is still read by
                        ' strFieldName.
                        Dim strFieldId As String = GetFieldDisplayName(strFieldName, spList)
                        Dim spFieldType As SPFieldType = spLstItem.Fields(strFieldId).Type
                        Dim spField As SPField = spLstItem.Fields(strFieldId)
                        ' Date time should consider from data and time zone aspects of farm and user (sep-18-2013)
                        readStage = 0
                        cellValue = ""
                        ' A RelatedItems field whose type reads as Invalid is not shown raw. Its
                        ' stored text is turned into a count phrase instead.
                        If strFieldName = "RelatedItems" AndAlso spFieldType = SPFieldType.Invalid Then
                            Dim relatedItemsValue As Object = spLstItem(strFieldName)
                            If relatedItemsValue.Contains("[") AndAlso relatedItemsValue.Contains("]") Then
                                relatedItemsValue = relatedItemsValue.TrimStart("[, ")
                                relatedItemsValue = relatedItemsValue.TrimEnd("], ")
                            End If
                            Dim relatedItemCount As Integer = 0
                            Dim relatedItemParts As String() = Nothing
                            cellValue = relatedItemsValue.ToString()
                            If Not String.IsNullOrEmpty(cellValue) Then
                                If cellValue.Contains("}") Then
                                    ' The count is the number of "}" characters. For example,
                                    ' "{a},{b}" splits into "{a", ",{b" and "", which gives 3
                                    ' parts and so 2 related items.
                                    relatedItemParts = cellValue.Split(New Char() {"}"c})
                                    If relatedItemParts.Count <= 0 Then
                                        relatedItemCount = 0
                                    Else
                                        relatedItemCount = relatedItemParts.Count - 1
                                    End If
                                End If
                            Else
                                relatedItemCount = 0
                            End If
                            ' A count of 0 or 1 takes the singular wording, for example "0 related
                            ' item". A count of 2 gives "2 related items".
                            cellValue = IIf(relatedItemCount <= 1, relatedItemCount.ToString & " related item", relatedItemCount.ToString & " related items")
                        Else
                            ' An empty field makes ToString fail on Nothing while readStage is 0.
                            ' Execution then resumes past this line with cellValue still "", so an
                            ' empty cell is written.
                            cellValue = spLstItem(strFieldName).ToString()
                        End If
                        readStage = 1
                        If cellValue <> "" Then
                            ' FormatFieldValue runs first and FormatColumnValue formats its
                            ' result. Empty values skip both.
                            cellValue = FormatFieldValue(strFieldName, cellValue, spFieldType, spField, spLstItem)
                            'add on 21-02-2015 for manage value from name
                            cellValue = FormatColumnValue(strFieldName, cellValue, spLstItem)
                            If spFieldType = SPFieldType.DateTime Then
                                If IsDate(cellValue) Then
                                    ' Parsing and re-printing puts the value into the current
                                    ' culture's default date-time text, for example 3/1/2014
                                    ' 4:16:00 PM.
                                    Dim objDateTime As DateTime = DateTime.Parse(cellValue)
                                    cellValue = objDateTime.ToString()
                                    Dim fieldSchema As XmlDocument = New XmlDocument()
                                    ' The field's SchemaXml is read to find its Format attribute.
                                    ' If the attribute is missing, the error is raised with
                                    ' readStage at 2.
                                    fieldSchema.LoadXml(spLstItem.Fields(strFieldId).SchemaXml)
                                    Dim xmlDoc As XmlDocument = New XmlDocument()
                                    xmlDoc.LoadXml(fieldSchema.InnerXml)
                                    readStage = 2
                                    If xmlDoc("Field").Attributes("Format").InnerText <> "" Then
                                        Dim strxmlfield As String
                                        strxmlfield = xmlDoc("Field").Attributes("Format").InnerText
                                        'date like 3/1/2014 4:16:00 PM
                                        Select Case strxmlfield
                                            Case "DateOnly"
                                                ' For a DateOnly field only the text before the
                                                ' first space is kept. For example, "3/1/2014
                                                ' 4:16:00 PM" becomes "3/1/2014".
                                                If (cellValue.Contains(" ")) Then
                                                    cellValue = cellValue.Substring(0, cellValue.IndexOf(" "))
                                                End If
                                            Case Else
                                                cellValue = cellValue
                                        End Select
                                        strxmlfield = ""
                                    End If
                                End If
                                intCell = 3
                            End If
                        End If
                        ' For the Folder content type, an empty child-count field falls back to
                        ' the folder's own ItemCount or SubFolders.Count. The number is stored as
                        ' text in cellValue.
                        If cellValue = "" And strFieldName = "ItemChildCount" And _contentTypeName = "Folder" Then
                            cellValue = spLstItem.Folder.ItemCount
                        ElseIf cellValue = "" And strFieldName = "FolderChildCount" And _contentTypeName = "Folder" Then
                            cellValue = spLstItem.Folder.SubFolders.Count
                        End If
                        ' Columns are filled by position, so a missing or extra entry in
                        ' oFieldList shifts every value after it.
                        oDataRow(iCount) = cellValue
                        cellValue = ""
                        iCount = iCount + 1
                    Next
                    _reportTable.Rows.Add(oDataRow)
                    If Not oDataRow Is Nothing Then
                        oDataRow = Nothing
                    End If
                    ' The adapter is updated once per matching item, so each row reaches the
                    ' database before versions are processed.
                    _reportAdapter.Update(_reportTable)
                    ' The status line is shown once per call and names the first matching item.
                    If statusShown = False Then
                        WriteToInfoBox_CurrentThread("Retrieving Content Type information for '" & spList.Title & "' in '" & spLstItem.Name & "'", 0)
                        statusShown = True
                    End If
                    ' The select command is set to all columns of _tableName on _connection before
                    ' the version history is written.
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName, _connection)
                    _reportAdapter.SelectCommand.Connection = _connection
                    Dim itemVersionCollection As SPListItemVersionCollection = spLstItem.Versions
                    If Not itemVersionCollection Is Nothing Then
                        If itemVersionCollection.Count <> 0 Then
                            ' Only items with at least one version are passed on, together with
                            ' the same field list and list.
                            GetVersionHistoryDetails2(itemVersionCollection, spLstItem, oFieldList, spList)
                        End If
                    End If
                End If
            Next
            ' spSubFolders.Folder is the folder that owns this subfolder collection. When it has
            ' subfolders, they are exported with the same query and fields.
            If spSubFolders.Folder.SubFolders.Count > 0 Then
                ExportFolderItems(spSubFolders.Folder.SubFolders, oSPQuery, spList, oFieldList)
            End If
        End If
        Exit Sub
ErrHandler:
        If readStage = 0 Then
            If Err.Number = 91 Then
                cellValue = cellValue
            End If
        ElseIf readStage = 1 Then
            If Err.Number = 13 Then
                cellValue = cellValue
            End If
        ElseIf readStage = 2 Then
            If Err.Number = 91 Then
                cellValue = cellValue
            End If
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListContentTypeMetadataInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        End If
        ' Because each stage has only one matching Err.Number and there is no else-branch inside a
        ' stage, any error raised while readStage is 0, 1 or 2 is passed over without a log entry.
        Resume Next
    End Sub
End Class
