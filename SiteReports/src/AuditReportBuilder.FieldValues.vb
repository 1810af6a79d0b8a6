' Copies the items of one content type from a SharePoint list into a SQL-backed report table,
' walking the list's folders recursively and turning each view field's raw stored value into
' readable text. ExportFolderItems drives the walk: for each item whose content type matches
' _contentTypeName it fills a DataRow with fixed web, list and item columns plus one column per
' view field, writes it through _reportAdapter, and passes the item's versions to
' GetVersionHistoryDetails2. Each raw value goes first through FormatFieldValue, chosen by field
' type, then through FormatColumnValue, chosen by internal field name. Most formatting failures
' are caught and logged to ErrorLog, and the value read so far is kept.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Imports System.Data.SqlClient

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter


    ''' <summary>
    ''' Fills and saves one report row per matching item in every folder of collFolders, then
    ''' recurses into subfolders. Items are always fetched from _list, while thisList only supplies
    ''' the title for status text and the list for display-name lookup. The recursive call passes
    ''' _list as thisList. q1 is one query object shared across the whole recursion, and only its
    ''' Folder is changed.
    ''' </summary>
    Private Sub ExportFolderItems(ByVal collFolders As SPFolderCollection, ByVal q1 As SPQuery, ByVal thisList As SPList, ByVal lstViewFields As List(Of String))
        ' Tracks how far reading a field value got, so the Catch below can decide whether the
        ' failure is logged.
        Dim readStage As Integer
        For Each folder As SPFolder In collFolders
            ' This is set at the top of every iteration, so a recursive call that points q1 at a
            ' subfolder does not affect the next sibling folder in this loop.
            q1.Folder = folder
            Dim folderItems As SPListItemCollection
            folderItems = _list.GetItems(q1)
            Dim cellvalue As String = ""
            Dim myType As SPBaseType
            myType = _list.BaseType
            For Each oListItem As SPListItem In folderItems
                Dim itemrow As DataRow 'For internal field values
                itemrow = _reportTable.NewRow
                ' View-field values fill columns by position from index 6 onward, one column per
                ' entry in lstViewFields, in the same order.
                Dim Rowindex As Integer = 6
                For Each fieldname As String In lstViewFields
                    ' The content-type match is tested again for each field. An item of another
                    ' type leaves its row untouched, and the row is later neither saved nor
                    ' versioned.
                    If String.Equals(oListItem.GetFormattedValue("ContentType"), _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then

                        ' Cancellation is checked once per field. Exiting here drops the row being
                        ' built and skips every remaining item and subfolder.
                        If IsCancellationRequested() Then Exit Sub

                        UpdateStatus("Retrieving  Content type information for '" + thisList.Title + "' in '" + folder.Name + "'", 0)


                        ' These fixed columns are rewritten with the same values for every field
                        ' of the item. Only the first write matters.
                        itemrow("Web URL") = _web.Url
                        itemrow("Web Title") = _web.Title
                        itemrow("List URL") = _list.RootFolder.ServerRelativeUrl
                        itemrow("List Name") = _list.Title
                        itemrow("Item URL") = oListItem.Url
                        itemrow("Item Name") = oListItem.Name

                        Try
                            ' The internal name is mapped to a display name to index
                            ' oListItem.Fields. The value itself is still read by internal name.
                            Dim fname As String = GetFieldDisplayName(fieldname, thisList)
                            Dim fieldtype1 As SPFieldType = oListItem.Fields(fname).Type
                            Dim field As SPField = oListItem.Fields(fname)

                            ' Both values are reset before each field so that a failure can be
                            ' traced to this field's read and not an earlier one.
                            cellvalue = "" : readStage = 0
                            ' A RelatedItems field of type Invalid is shown as a count, not as raw
                            ' text. For other types its raw value is used as is.
                            If fieldname = "RelatedItems" Then
                                If fieldtype1 = SPFieldType.Invalid Then
                                    Dim relatedItemsValue = oListItem.Item(fieldname)
                                    ' Brackets are trimmed only when both are present. The count
                                    ' below is the number of "}" characters. For example,
                                    ' "{a},{b}" splits into "{a}", ",{b}" and "", which is 3
                                    ' parts, giving a count of 2.
                                    If (relatedItemsValue.Contains("[")) AndAlso (relatedItemsValue.Contains("]")) Then
                                        relatedItemsValue = relatedItemsValue.TrimStart("[, ").TrimEnd("], ")
                                    End If
                                    Dim relatedItemParts As String() = Nothing : Dim relatedItemCount As Integer = 0
                                    cellvalue = relatedItemsValue.ToString()
                                    If Not String.IsNullOrEmpty(cellvalue) Then
                                        If cellvalue.Contains("}") Then
                                            relatedItemParts = cellvalue.Split("}")
                                            If relatedItemParts.Count <= 0 Then relatedItemCount = 0 Else relatedItemCount = relatedItemParts.Count - 1
                                        End If
                                    Else
                                        relatedItemCount = 0
                                    End If
                                    ' A count of 0 or 1 gets the singular label, so an empty value
                                    ' becomes "0 related item" and two entries become "2 related
                                    ' items".
                                    cellvalue = IIf(relatedItemCount <= 1, relatedItemCount.ToString() + " related item", relatedItemCount.ToString() + " related items")
                                Else
                                    cellvalue = oListItem.Item(fieldname).ToString()
                                End If
                            Else
                                cellvalue = oListItem.Item(fieldname).ToString()
                            End If
                            ' Stage 1 means the raw value was read. Any later failure in
                            ' formatting is logged by the Catch.
                            readStage = 1

                            ' Empty values skip all formatting. For DocIcon they may be replaced
                            ' by the content type name further down.
                            If cellvalue <> "" Then
                                cellvalue = FormatFieldValue(fieldname, cellvalue, fieldtype1, field, oListItem)
                                cellvalue = FormatColumnValue(fieldname, cellvalue, oListItem)
                                ' A date is parsed and written back in the current culture's
                                ' default form. The field schema is then checked for a display
                                ' format.
                                If fieldtype1 = SPFieldType.DateTime Then
                                    Dim stdate As DateTime : stdate = DateTime.Parse(cellvalue)
                                    cellvalue = stdate.ToString
                                    Dim fieldSchema As Xml.XmlDocument = New Xml.XmlDocument
                                    fieldSchema.LoadXml(oListItem.Fields(fname).SchemaXml)
                                    Dim fieldSchemaCopy As Xml.XmlDocument = New Xml.XmlDocument
                                    fieldSchemaCopy.LoadXml(fieldSchema.InnerXml)
                                    readStage = 2
                                    Try
                                        ' If the schema has no Format attribute, this access
                                        ' throws, and the Catch keeps the date text unchanged.
                                        If fieldSchemaCopy.Item("Field").Attributes("Format").InnerText <> "" Then
                                            Dim dateFormat As String = ""
                                            Try
                                                dateFormat = fieldSchemaCopy.Item("Field").Attributes("Format").InnerText
                                                Select Case dateFormat
                                                    Case "DateOnly"
                                                        ' For DateOnly fields, only the text before the
                                                        ' first space is kept, which drops the time part of
                                                        ' the culture's default date-time form.
                                                        If cellvalue.Contains(" ") Then
                                                            cellvalue = cellvalue.Substring(0, (cellvalue.IndexOf(" ")))
                                                        End If
                                                    Case Else
                                                        cellvalue = cellvalue
                                                End Select
                                                dateFormat = ""
                                            Catch ex As Exception
                                                cellvalue = cellvalue
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        cellvalue = cellvalue
                                    End Try
                                    readStage = 3
                                End If
                            End If

                            ' An empty DocIcon value is shown as the item's content type name.
                            If cellvalue = "" And fieldname = "DocIcon" Then
                                cellvalue = oListItem.ContentType.Name
                            End If
                        Catch ex As Exception


                            Dim folderCheck As Boolean = False
                            ' If reading DocIcon fails, the row records "Folder". Any other failed
                            ' field records an empty cell.
                            If fieldname = "DocIcon" Then
                                cellvalue = "Folder"
                                folderCheck = True
                            Else
                                cellvalue = ""
                            End If

                            ' readStage records how far the read got: 0 before the value was read, 1
                            ' after it, 2 while the date format was being read, 3 when done.
                            ' Failures at stage 0 or 2 are not logged; all others are.
                            If readStage = 0 Then
                                If Err.Number = 91 Then
                                    cellvalue = cellvalue
                                End If
                            ElseIf readStage = 2 Then
                                If Err.Number = 91 Then
                                    cellvalue = cellvalue
                                End If
                            Else
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "SubFoldersInViews1()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                            End If

                        End Try

                        ' The cell is written even after a caught failure, so the column positions
                        ' stay aligned with lstViewFields.
                        itemrow(Rowindex) = cellvalue
                        Rowindex += 1
                        cellvalue = ""
                    End If

                Next
                ' Only items of the wanted content type are appended. Items of other types leave
                ' their row unused.
                If String.Equals(oListItem.GetFormattedValue("ContentType"), _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                    _reportTable.Rows.Add(itemrow)
                    If itemrow IsNot Nothing Then
                        itemrow = Nothing
                    End If
                    ' Each matching row is pushed to the database at once, one Update per item,
                    ' rather than in a batch at the end.
                    _reportAdapter.Update(_reportTable)
                    ' The select command is rebuilt on the shared connection after every update,
                    ' so the adapter stays bound to _tableName for the next call.
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName, _connection)
                    _reportAdapter.SelectCommand.Connection = _connection
                End If

                Dim lstVersions As SPListItemVersionCollection
                lstVersions = oListItem.Versions
                ' Version history is exported only for matching items that have at least one
                ' version.
                If String.Equals(oListItem.GetFormattedValue("ContentType"), _contentTypeName, StringComparison.InvariantCultureIgnoreCase) AndAlso lstVersions IsNot Nothing AndAlso lstVersions.Count > 0 Then GetVersionHistoryDetails2(lstVersions, oListItem, lstViewFields, thisList)

            Next
            ' Recursion goes depth-first. A folder's own items are written before any item in its
            ' subfolders.
            If folder.SubFolders.Count <> 0 Then
                ExportFolderItems(folder.SubFolders, q1, _list, lstViewFields)
            End If
        Next
    End Sub

''' <summary>
''' Turns a raw stored field value into display text according to the field's type. Types not
''' listed, and GridChoice, return the value unchanged. Some branches log failures to ErrorLog and
''' return whatever they had reached. Branches without a Try let exceptions reach the caller, which
''' in ExportFolderItems is the per-field Catch.
''' </summary>
Private Function FormatFieldValue(ByVal fieldname As String, ByVal cellvalue As String, ByVal fieldtype1 As SPFieldType, ByVal field As SPField, Optional ByVal oListItem As SPListItem = Nothing) As String
        Dim separatorPositions As List(Of Integer)
        Dim tabstart As Integer
        Select Case fieldtype1
            ' Numeric workflow status codes become labels. A code not listed is returned as it
            ' came in.
            Case SPFieldType.WorkflowStatus
                Select Case cellvalue
                    Case 0 : cellvalue = "Not Started"
                    Case 1 : cellvalue = "Failed on Start"
                    Case 2 : cellvalue = "In Progress"
                    Case 3 : cellvalue = "Error Occurred"
                    Case 4 : cellvalue = "Canceled"
                    Case 5 : cellvalue = "Completed"
                    Case 6 : cellvalue = "Failed on Start (retrying)"
                    Case 7 : cellvalue = "Error Occurred (retrying)"
                    Case 15 : cellvalue = "Canceled"
                    Case 16 : cellvalue = "Approved"
                    Case 17 : cellvalue = "Rejected"
                    Case Else : cellvalue = cellvalue
                End Select
            ' Multi-value lookups come as id;#text pairs, and every other piece after a "#" is
            ' kept. For example, "1;#Alpha;#2;#Beta" has three "#", giving "Alpha; " from the loop
            ' and "Beta" after the last "#", so the result is "Alpha; Beta".
            Case SPFieldType.Lookup
                Try
                    Dim str As String : Dim newstr As String
                    separatorPositions = New List(Of Integer)
                    For tabstart = 0 To cellvalue.Length - 1
                        If cellvalue.ElementAt(tabstart).ToString = "#" Then
                            separatorPositions.Add(tabstart)
                        End If
                    Next
                    ' With a single "#", as in "3;#Gamma", only the text after it is kept, giving
                    ' "Gamma".
                    If separatorPositions.Count > 1 Then
                        Dim cellvalue1 As String
                        cellvalue1 = "" : str = "" : newstr = ""
                        str = cellvalue : Dim i As Integer = 0
                        ' The loop runs one step fewer than the number of "#", so the final piece
                        ' is appended separately from the text after the last "#".
                        For i = 0 To separatorPositions.Count
                            If i = separatorPositions.Count - 1 Then Exit For
                            str = str.Substring(str.IndexOf("#") + 1)
                            newstr = str
                            str = str.Substring(0, str.IndexOf(";"))
                            If (i Mod 2) = 0 Then cellvalue1 += str + "; " Else cellvalue1 = cellvalue1
                            str = newstr
                        Next
                        ' The last value has no trailing ";" to cut at, so it is taken from after
                        ' the last "#" and appended.
                        cellvalue = cellvalue.Substring(cellvalue.LastIndexOf("#") + 1)
                        cellvalue = cellvalue1 + cellvalue
                    Else
                        cellvalue = cellvalue.Substring(cellvalue.IndexOf("#") + 1)
                    End If
                    ' These checks run on the already-split result and strip one more prefix if
                    ' one remains. A "datetime" value is parsed, shifted to local time and written
                    ' in invariant culture.
                    If cellvalue.Contains("datetime") Then
                        cellvalue = cellvalue.Substring((cellvalue.IndexOf("#") + 1))
                        Dim dt As Date = Date.Parse(cellvalue)
                        dt = dt.ToLocalTime
                        cellvalue = dt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ElseIf cellvalue.Contains(";#") Then
                        cellvalue = cellvalue.Substring(cellvalue.IndexOf("#") + 1)
                    ElseIf cellvalue.Contains(",#") Then
                        cellvalue = cellvalue.Substring(0, cellvalue.IndexOf(","))
                    ElseIf cellvalue.Contains("#") Then
                        cellvalue = cellvalue.Substring(cellvalue.IndexOf("#") + 1)
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "TypeRelatedValuesFormatting() - Type.LookuP", Err.Number & vbTab & Err.Description & vbTab)
                End Try
            ' Values of the form label|id;label|id keep only the labels. For example,
            ' "A|x;B|y;C|z" gives "A; B; C", and "A|x" gives "A".
            Case SPFieldType.Invalid
                Try
                    separatorPositions = New List(Of Integer)
                    For tabstart = 0 To cellvalue.Length - 1
                        If cellvalue.ElementAt(tabstart).ToString = "|" Then
                            separatorPositions.Add(tabstart)
                        End If
                    Next
                    If separatorPositions.Count > 1 Then
                        Dim cellvalue1 As String : Dim cellvalue2 As String
                        cellvalue1 = "" : cellvalue2 = "" : Dim str As String = ""
                        str = cellvalue : Dim newstr As String = ""
                        For i = 0 To separatorPositions.Count
                            If i = separatorPositions.Count - 1 Then Exit For
                            ' The first label lies before the first "|". Every later label is
                            ' found after a ";" and before the next "|".
                            If i = 0 Then cellvalue1 += str.Substring(0, str.IndexOf("|")) + "; "
                            str = str.Substring(str.IndexOf(";") + 1)
                            cellvalue2 = str
                            str = str.Substring(0, str.IndexOf("|"))
                            cellvalue1 += str + "; "
                            str = cellvalue2
                        Next
                        cellvalue = cellvalue1.Substring(0, cellvalue1.Length - 2)
                    Else
                        ' With at most one "|", any text from the "|" onward is dropped.
                        If cellvalue.Contains("|") Then cellvalue = cellvalue.Substring(0, cellvalue.IndexOf("|"))
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "TypeRelatedValuesFormatting() - Type.Invalid()", Err.Number & vbTab & Err.Description & vbTab)
                End Try
            Case SPFieldType.AllDayEvent
                If String.Equals(cellvalue, "True") Then
                    cellvalue = "Yes"
                ElseIf String.Equals(cellvalue, "False") Then
                    cellvalue = "No"
                End If
            ' "True" is replaced by the attachment file names, for example "Yes - a.txt; b.pdf",
            ' or just "Yes" if the collection is empty. oListItem must be supplied for this type.
            Case SPFieldType.Attachments
                If String.Equals(cellvalue, "True") Then
                    cellvalue = ""
                    Dim attachmentNames As SPAttachmentCollection = oListItem.Attachments()

                    For iattach = 0 To attachmentNames.Count - 1
                        cellvalue += attachmentNames.Item(iattach) + "; "
                    Next
                    ' The trailing "; " from the loop is removed before the "Yes - " prefix is
                    ' added.
                    If cellvalue.EndsWith("; ") Then cellvalue = cellvalue.TrimEnd(" "c).TrimEnd(";"c)
                    If cellvalue = "" Then cellvalue = "Yes" Else cellvalue = "Yes - " + cellvalue
                ElseIf String.Equals(cellvalue, "False") Then
                    cellvalue = "No"
                End If
            Case SPFieldType.Computed
                ' Values holding a div are parsed as XML and reduced to their text. Markup that is
                ' not well-formed XML is kept as raw text.
                If cellvalue.Contains("<div") Then
                    Dim divdoc As New Xml.XmlDocument
                    Try
                        divdoc.LoadXml(cellvalue)
                        cellvalue = divdoc.InnerText
                    Catch ex As Exception
                        cellvalue = cellvalue
                    End Try
                End If
            Case SPFieldType.Note
                If cellvalue.Contains("<div") Then
                    Dim divdoc As New Xml.XmlDocument
                    Try
                        divdoc.LoadXml(cellvalue)
                        cellvalue = divdoc.InnerText
                    Catch ex As Exception
                        cellvalue = cellvalue
                    End Try
                Else
                    cellvalue = cellvalue
                End If
            Case SPFieldType.Text
                If cellvalue.Contains("<div") Then
                    Dim divdoc As New Xml.XmlDocument
                    Try
                        divdoc.LoadXml(cellvalue)
                        cellvalue = divdoc.InnerText
                    Catch ex As Exception
                        cellvalue = cellvalue
                    End Try
                Else
                    cellvalue = cellvalue
                End If
            ' User values are id;#name pairs, and the names are joined with "; ". For example,
            ' "5;#Ann;#7;#Bob" gives "Ann; Bob", and "5;#Ann" gives "Ann". A value with no "#" is
            ' returned unchanged.
            Case SPFieldType.User
                Dim hashPositions As New List(Of Integer)
                Try
                    For i = 0 To cellvalue.Length - 1
                        If cellvalue.ElementAt(i).ToString = "#" Then
                            hashPositions.Add(i)
                        End If
                    Next
                    If hashPositions.Count <> 0 Then
                        Dim remainder As String : Dim nextRemainder As String : Dim joinedValues As String
                        remainder = "" : nextRemainder = "" : joinedValues = ""
                        remainder = cellvalue : Dim index As Integer = 0
                        For index = 0 To hashPositions.Count
                            If index = hashPositions.Count - 1 Then Exit For
                            remainder = remainder.Substring(remainder.IndexOf("#") + 1)
                            nextRemainder = remainder
                            remainder = remainder.Substring(0, remainder.IndexOf(";"))
                            If (index Mod 2) = 0 Then joinedValues += remainder + "; " Else joinedValues = joinedValues
                            remainder = nextRemainder
                        Next
                        cellvalue = cellvalue.Substring(cellvalue.LastIndexOf("#") + 1)
                        cellvalue = joinedValues + cellvalue
                    Else
                        If cellvalue.Contains(";#") Then
                            cellvalue = cellvalue.Substring(cellvalue.IndexOf("#") + 1)
                        ElseIf cellvalue.Contains(",#") Then
                            cellvalue = cellvalue.Substring(0, cellvalue.IndexOf(","))
                        End If
                    End If
                Catch ex As Exception
                    ' If parsing fails partway, the text after the last "#" is kept. Only failures
                    ' on values without ";#" are logged.
                    If cellvalue.Contains(";#") Then
                        cellvalue = cellvalue.Substring(cellvalue.LastIndexOf("#") + 1)
                    Else
                        cellvalue = cellvalue
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "TypeRelatedValuesFormatting() - Type.User()", Err.Number & vbTab & Err.Description & vbTab)
                    End If
                End Try
            ' Calculated values carry a type prefix before "#". For example, "float;#12.5" gives
            ' "12.5". Date results are parsed, shifted to local time and written in invariant
            ' culture.
            Case SPFieldType.Calculated
                If cellvalue.Contains("datetime") Then
                    cellvalue = cellvalue.Substring((cellvalue.IndexOf("#") + 1))
                    Dim dt As Date = Date.Parse(cellvalue)
                    dt = dt.ToLocalTime
                    cellvalue = dt.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ElseIf cellvalue.Contains("#") Then
                    cellvalue = cellvalue.Substring((cellvalue.IndexOf("#") + 1))
                End If
            ' Choices stored as ";#Red;#Blue;#" are joined with commas, giving "Red, Blue". The
            ' text is cut at the last comma to drop the trailing separator.
            Case SPFieldType.MultiChoice
                Dim hashPositions As New List(Of Integer)
                Try
                    For i = 0 To cellvalue.Length - 1
                        If cellvalue.ElementAt(i).ToString = "#" Then
                            hashPositions.Add(i)
                        End If
                    Next
                    ' One "#" or none falls to the else branch, which keeps the text after the
                    ' first "#". With no "#" at all, that is the whole value.
                    If hashPositions.Count > 1 Then
                        Dim remainder As String : Dim nextRemainder As String : Dim joinedValues As String
                        joinedValues = "" : remainder = "" : nextRemainder = ""
                        remainder = cellvalue : Dim index As Integer = 0
                        For index = 0 To hashPositions.Count
                            If index = hashPositions.Count - 1 Then Exit For
                            remainder = remainder.Substring(remainder.IndexOf("#") + 1)
                            nextRemainder = remainder
                            remainder = remainder.Substring(0, remainder.IndexOf(";"))
                            joinedValues = joinedValues + remainder + ", "
                            remainder = nextRemainder
                        Next
                        cellvalue = joinedValues.Substring(0, joinedValues.LastIndexOf(","))
                    Else
                        cellvalue = cellvalue.Substring((cellvalue.IndexOf("#") + 1))
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "TypeRelatedValuesFormatting() - Type.MulitChoice()", Err.Number & vbTab & Err.Description & vbTab)
                End Try
            ' Fields whose schema sets Percentage to TRUE are multiplied by 100 and suffixed. For
            ' example, "0.25" gives "25 %". Values that already contain "%" are left alone.
            Case SPFieldType.Number
                Dim num As Integer = 0
                Dim fieldSchema As Xml.XmlDocument = New Xml.XmlDocument
                Try
                    fieldSchema.LoadXml(field.SchemaXml)
                    Dim percentageAttribute As String = ""
                    If Not cellvalue.Contains("%") Then
                        num = 1
                        If fieldSchema.InnerXml.Contains("Percentage") Then percentageAttribute = fieldSchema.DocumentElement.GetAttribute("Percentage")
                        num = 2
                        If percentageAttribute = "TRUE" Then
                            cellvalue = (CDbl(cellvalue) * 100)
                            cellvalue += " %"
                        End If
                        num = 3
                    End If
                Catch ex As Exception
                    cellvalue = cellvalue
                    ' Error 13, a type mismatch such as CDbl on non-numeric text, keeps the value
                    ' and is not logged. Other errors are logged.
                    If Err.Number = 13 Then
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "TypeRelatedValuesFormatting() - Type.Number", Err.Number & vbTab & Err.Description & vbTab)
                    End If
                End Try
            ' GridChoice has an empty branch, so its value is returned unchanged.
            Case SPFieldType.GridChoice
            ' Both "True"/"False" and "1"/"0" become "Yes"/"No". Other text passes through.
            Case SPFieldType.CrossProjectLink
                If String.Equals(cellvalue, "True") Then
                    cellvalue = "Yes"
                ElseIf cellvalue = "False" Then
                    cellvalue = "No"
                ElseIf String.Equals(cellvalue, "0") Then
                    cellvalue = "No"
                ElseIf String.Equals(cellvalue, "1") Then
                    cellvalue = "Yes"
                End If
            ' Recurrence flags become "Yes" or "No". Any other text is kept.
            Case SPFieldType.Recurrence
                If String.Equals(cellvalue, "True") Then
                    cellvalue = "Yes"
                ElseIf String.Equals(cellvalue, "False") Then
                    cellvalue = "No"
                End If
            ' Moderation status codes 0 to 4 become labels. Any other value passes through.
            Case SPFieldType.ModStat
                If String.Equals(cellvalue, "0") Then
                    cellvalue = "Approved"
                ElseIf String.Equals(cellvalue, "1") Then
                    cellvalue = "Rejected"
                ElseIf String.Equals(cellvalue, "2") Then
                    cellvalue = "Pending"
                ElseIf String.Equals(cellvalue, "3") Then
                    cellvalue = "Draft"
                ElseIf String.Equals(cellvalue, "4") Then
                    cellvalue = "Scheduled"
                End If
        End Select
        Return cellvalue
    End Function

    ''' <summary>
    ''' Applies formatting tied to particular internal field names after FormatFieldValue has run.
    ''' Any runtime error jumps to SkipError, which logs it and returns cellvalue as it stood at the
    ''' failure.
    ''' </summary>
    Private Function FormatColumnValue(ByVal fieldname As String, ByVal cellvalue As String, Optional ByVal oListItem As SPListItem = Nothing) As String
        ' With this unstructured handler, a parse failure such as non-numeric size text does not
        ' propagate to ExportFolderItems.
        On Error GoTo SkipError
        Select Case fieldname
            ' Sizes are bytes shown as whole kilobytes. The Double from "/" is rounded on
            ' assignment to Integer, so "2048" gives "2 KB" and "500" rounds to 0, shown as "1
            ' KB". Zero or negative gives "0 KB".
            Case "FileSizeDisplay"
                Dim size As Integer = Integer.Parse(cellvalue)
                If size > 0 Then
                    ' Rounding goes to the nearest integer with ties to even, so 1536 bytes gives
                    ' 2 and 2560 bytes gives 2.
                    size = size / 1024
                    cellvalue = size.ToString
                    cellvalue = String.Format(cellvalue, "#00.0")
                    If cellvalue = "0" Then cellvalue = "1"
                Else
                    cellvalue = 0
                End If
                ' The unit is added in every case, including the zero branch.
                cellvalue += " KB"
            Case "File_x0020_Size"
                Dim size As Integer = Integer.Parse(cellvalue)
                If size > 0 Then
                    size = size / 1024
                    cellvalue = size.ToString
                    cellvalue = String.Format(cellvalue, "#00.0")
                    If cellvalue = "0" Then cellvalue = "1"
                Else
                    cellvalue = 0
                End If
                cellvalue += " KB"
            ' The width value is joined with the item's ImageHeight, giving for example "640 x
            ' 480". If oListItem is not passed or has no height, the error path returns the width
            ' alone.
            Case "ImageSize"
                Dim finalcellvalue As String : Dim value1 As String = ""
                value1 = oListItem.Item("ImageHeight").ToString()
                finalcellvalue = cellvalue + " " + "x" + " " + value1
                cellvalue = finalcellvalue
        End Select
        Return cellvalue
' This is reached only through On Error. The normal path returns at the Return statement before
' the label.
SkipError:
        cellvalue = cellvalue
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ColumnBasedValueFormatting()", Err.Number & vbTab & Err.Description & vbTab)
        Return cellvalue
    End Function

End Class
