' Looks up SharePoint field names in both directions and turns a list item's version collection
' into rows of a report table that is saved back through a SQL data adapter.
' GetVersionHistoryDetails2 reads the class-level _web, _list, _reportTable, _reportAdapter,
' _connection and _tableName. It resolves each selected internal column name to a display name
' through GetFieldDisplayName before reading the value from each version. Errors are handled with
' On Error and Resume Next, and a position marker decides which errors are silently skipped.
' ResolveItemName splits a comma-separated related-item reference and searches the subwebs of a
' web for the referenced list.
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR.Log

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Walks every field of the list and returns the Title of the last field whose InternalName
    ''' matches, or an empty string when none matches; after an error it logs and falls through End
    ''' Function, so the caller receives Nothing rather than an empty string.
    ''' </summary>
    Public Shared Function GetFieldDisplayName(ByVal internalName As String, ByVal splist As Microsoft.SharePoint.SPList) As String
        On Error GoTo L0
        Dim fields As Microsoft.SharePoint.SPFieldCollection = splist.Fields
        Dim fld As Microsoft.SharePoint.SPField
        Dim result As String = ""
        For Each fld In fields
            If fld.InternalName = internalName Then
                result = fld.Title
            End If
        Next
        Return result
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetDisplayNameOfField()", Err.Number & vbTab & Err.Description & vbTab)
    End Function

    ''' <summary>
    ''' Mirror of GetFieldDisplayName: returns the InternalName of the last field whose Title equals
    ''' displayName, an empty string when none matches, or Nothing after a logged error.
    ''' </summary>
    Public Shared Function GetFieldInternalName(ByVal displayName As String, ByVal splist As Microsoft.SharePoint.SPList) As String
        On Error GoTo L0
        Dim fields As Microsoft.SharePoint.SPFieldCollection = splist.Fields
        Dim fld As Microsoft.SharePoint.SPField
        Dim result As String = ""
        For Each fld In fields
            If fld.Title = displayName Then
                result = fld.InternalName
            End If
        Next
        Return result
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetDisplayNameOfField()", Err.Number & vbTab & Err.Description & vbTab)
    End Function

    ''' <summary>
    ''' Writes one report row per version in v, with one value for each entry of selColumns, which
    ''' holds internal field names; it stops early when IsCancelled reports true.
    ''' </summary>
    Private Sub GetVersionHistoryDetails2(ByVal v As Microsoft.SharePoint.SPListItemVersionCollection, ByVal itm As Microsoft.SharePoint.SPListItem, ByVal selColumns As List(Of String), ByVal vList As Microsoft.SharePoint.SPList)
        On Error GoTo L1
        ' Counts processed versions; while it is still zero, only the fixed columns are filled and
        ' the row is never added, so rows are written from the second version in the collection
        ' onward.
        Dim columnCount As Integer = 0
        Dim DateFormat As Boolean = False
        Dim val As String = ""
        Dim position As Integer = 0
        Dim newRow As System.Data.DataRow
        Dim sel As String
        Dim col As Microsoft.SharePoint.SPFieldCollection
        Dim logged As Boolean
        Dim ver As Microsoft.SharePoint.SPListItemVersion
        Dim values As Object
        Dim editorValue As String
        Dim tempValue As String
        Dim displayName As String
        Dim fieldType As Microsoft.SharePoint.SPFieldType
        Dim fldVersion As Microsoft.SharePoint.SPField
        For Each ver In v
            newRow = _reportTable.NewRow
            col = ver.Fields
            ' The first six table columns hold web, list and item identity, so version values
            ' start at index 6; the nth selected column always lands in column 6+n because
            ' versionColumn advances even for skipped columns.
            Dim versionColumn As Integer = 6
            logged = False
            For Each sel In selColumns
                ' Checked before every column, so a cancellation can leave the current version's
                ' row unsaved.
                If IsCancelled() Then
                    Exit Sub
                End If
                newRow("Web URL") = _web.Url
                newRow("Web Title") = _web.Title
                newRow("List URL") = Me._list.RootFolder.ServerRelativeUrl
                newRow("List Name") = Me._list.Title
                newRow("Item URL") = itm.Url
                newRow("Item Name") = ""
                If columnCount = 0 Then
                    Exit For
                End If

                ' This column is deliberately left empty in the row.
                If String.Equals(sel, "LinkFilename23") Then
                ElseIf sel = "Created" Then
                    newRow(versionColumn) = ver.Created
                ElseIf sel = "Author" Then
                    newRow(versionColumn) = ver.CreatedBy.LookupValue
                ElseIf sel = "Editor" Then
                    ' Extracts the name from the lookup text, for example "5;#A,#B" gives "A,#B",
                    ' then "A"; the last IndexOf returns -1, so "A" is kept. Text without a comma
                    ' makes Substring throw, and the handler logs the error and resumes.
                    editorValue = ver(sel).ToString
                    editorValue = editorValue.Substring((editorValue.IndexOf("#")) + 1)
                    editorValue = editorValue.Substring(0, editorValue.IndexOf(","))
                    newRow(versionColumn) = editorValue.Substring(editorValue.IndexOf("#") + 1)
                Else
                    tempValue = ""

                    ' The version's fields are indexed by display name, so the internal name is
                    ' first translated against vList.
                    displayName = GetFieldDisplayName(sel, vList)
                    fieldType = ver.Fields.Item(displayName).Type
                    fldVersion = ver.Fields.Item(displayName)
                    ' Position 0 marks the lookup stage, where error 91 (object reference not set)
                    ' from a missing field or null value is ignored and val stays empty.
                    position = 0
                    'The check-in comment column must return the value of this particular version
                    Dim versions As Microsoft.SharePoint.SPFileVersionCollection = ver.ListItem.File.Versions
                    ' Check-in comment and file size exist only on SPFileVersion, so the file
                    ' version whose VersionLabel equals this item version's label is found.
                    If sel = "_CheckinComment" Then
                        Dim _versions As Microsoft.SharePoint.SPFileVersionCollection = ver.ListItem.File.Versions
                        For Each version As Microsoft.SharePoint.SPFileVersion In _versions
                            If version.VersionLabel = ver.VersionLabel Then
                                val = version.CheckInComment
                            End If
                        Next
                    ElseIf (sel = "FileSizeDisplay" Or sel = "File_x0020_Size") Then
                        Dim versionsCollection As Microsoft.SharePoint.SPFileVersionCollection = ver.ListItem.File.Versions
                        For Each version As Microsoft.SharePoint.SPFileVersion In versionsCollection
                            If version.VersionLabel = ver.VersionLabel Then
                                Dim size As Integer
                                size = version.Size
                                val = size.ToString()
                            End If
                        Next

                    ElseIf sel = "ContentType" Then
                        ' For libraries, the content type id is read from the matching file
                        ' version's property bag, but only when its vti_sourcecontrolversion
                        ' equals "V" followed by the label; the id is then matched by string
                        ' against the library's content types.
                        If vList.BaseType <> SPBaseType.GenericList Then
                            Dim file_version_collection As Microsoft.SharePoint.SPFileVersionCollection
                            file_version_collection = ver.ListItem.File.Versions
                            For Each file_version As Microsoft.SharePoint.SPFileVersion In file_version_collection
                                Dim ListProperties As Hashtable = file_version.Properties
                                Dim listKeys As ICollection = ListProperties.Keys
                                Dim reqContentTypeId As String = ""
                                Dim VerReqfound As Boolean = False
                                If (ver.VersionLabel = file_version.VersionLabel) Then
                                    Dim versionCompareString As String = "V" + file_version.VersionLabel
                                    If (ListProperties("vti_sourcecontrolversion").ToString = versionCompareString) Then
                                        For Each key As Object In listKeys
                                            If (key.ToString = "ContentTypeId") Then
                                                reqContentTypeId = ListProperties(key.ToString()).ToString
                                            End If
                                        Next
                                        For Each cont_type As Microsoft.SharePoint.SPContentType In CType(file_version.File.DocumentLibrary, Microsoft.SharePoint.SPList).ContentTypes
                                            If cont_type.Id.ToString = reqContentTypeId Then
                                                val = cont_type.Name
                                            End If
                                        Next
                                    End If
                                End If
                            Next

                            ' The fallback reads the current item's content type, not the one this
                            ' version had.
                            If val = "" Then
                                'Version report for the Content Type column returns empty values
                                val = ver.ListItem("ContentType").ToString
                            End If

                        ElseIf vList.BaseType = SPBaseType.GenericList Then
                            ' For generic lists, the version itself carries ContentTypeId, which
                            ' is matched against the list's content types by its string form.
                            Dim _ctypeID As String = ver("ContentTypeId").ToString()
                            Dim splistContentTypes As Microsoft.SharePoint.SPContentTypeCollection = vList.ContentTypes
                            Dim targetContentType As Microsoft.SharePoint.SPContentType
                            For Each targetContentType In splistContentTypes
                                If targetContentType.Id.ToString = _ctypeID Then
                                    val = targetContentType.Name
                                End If
                            Next
                            If val = "" Then
                                val = ver.ListItem("ContentType").ToString
                            End If
                        End If

                    ElseIf sel = "RelatedItems" AndAlso fieldType = Microsoft.SharePoint.SPFieldType.Invalid Then

                        ' values is late-bound Object, so Contains and the trim calls resolve at
                        ' run time; brackets are only trimmed when both are present.
                        values = ver(sel)
                        If values.Contains("[") AndAlso values.Contains("]") Then
                            values = values.TrimStart("[, ")
                            values = values.TrimEnd("], ")
                        End If

                        Dim i As Integer = 0
                        Dim vals() As String = Nothing
                        val = values.ToString()
                        Dim titles As New List(Of String)
                        Dim w As Microsoft.SharePoint.SPWeb = Nothing
                        'Read the item titles
                        ParseRelatedItems(_web, val, titles)
                        val = [String].Empty
                        ' Each title is prefixed with CRLF, so titles A and B give
                        ' CRLF+"A"+CRLF+"B", and the leading CRLF is removed below to leave one
                        ' title per line.
                        For Each title As String In titles
                            val = [String].Concat(val, Chr(13) & Chr(10), title)
                        Next
                        If val.StartsWith(";") Then
                            val = val.TrimStart(";"c)
                        End If
                        If val.StartsWith(Chr(13) & Chr(10)) Then
                            val = val.Substring(val.IndexOf(Chr(13) & Chr(10)) + 2)
                        End If

                    Else

                        val = ver(sel).ToString
                    End If
                    ' Position 1 covers formatting, where every error is logged before resuming.
                    position = 1
                    If val <> "" Then
                        val = FormatFieldValue(sel, val, fieldType, fldVersion, itm)
                        val = FormatColumnValue(sel, val, Nothing)
                        ' Parsing assumes the formatted text is a date that DateTime.Parse accepts
                        ' under the current culture, and the value is treated as UTC before it is
                        ' shifted to the web's regional time zone.
                        If fieldType = Microsoft.SharePoint.SPFieldType.DateTime Then
                            'Version reports must show the time in the site's time zone
                            Dim fieldDate As DateTime = DateTime.Parse(val)
                            fieldDate = _web.RegionalSettings.TimeZone.UTCToLocalTime(fieldDate)
                            val = fieldDate.ToString

                            Dim fieldSchema As System.Xml.XmlDocument
                            fieldSchema = New System.Xml.XmlDocument()
                            ' The display format comes from the current item's field schema, not
                            ' the version's.
                            fieldSchema.LoadXml(itm.Fields(displayName).SchemaXml)
                            Dim fieldSchemaCopy As System.Xml.XmlDocument
                            fieldSchemaCopy = New System.Xml.XmlDocument()
                            fieldSchemaCopy.LoadXml(fieldSchema.InnerXml)
                            position = 2
                            ' A field schema without a Format attribute raises error 91 here,
                            ' which the handler ignores because position is 2.
                            If fieldSchemaCopy.Item("Field").Attributes("Format").InnerText <> "" Then
                                DateFormat = True
                                Dim formatName As String = fieldSchemaCopy.Item("Field").Attributes("Format").InnerText
                                Select Case formatName
                                    ' DateOnly keeps just the text before the first space,
                                    ' dropping the time part of the local time string.
                                    Case "DateOnly"
                                        If val.Contains(" ") Then
                                            val = val.Substring(0, val.IndexOf(" "))
                                        End If

                                    Case Else
                                        val = val
                                End Select
                                formatName = ""
                            End If
                            position = 3
                        End If
                        ' An empty rich-text wrapper counts as no value for Body, BodyAndMore,
                        ' Text and Note fields.
                        If (val = "<div></div>" And sel = "Body") Or (val = "<div></div>" And sel = "BodyAndMore") Or (val = "<div></div>" And fieldType = Microsoft.SharePoint.SPFieldType.Text) Or (val = "<div></div>" And fieldType = Microsoft.SharePoint.SPFieldType.Note) Then
                            val = ""
                        End If
                    End If
                    newRow(versionColumn) = val
                End If
                ' Cleared after every column so a value cannot carry over into the next column.
                val = ""
                versionColumn = versionColumn + 1
            Next
            ' Each completed row is added and pushed to the database immediately through the
            ' adapter, one update per version.
            If columnCount <> 0 Then
                _reportTable.Rows.Add(newRow)
                If Not newRow Is Nothing Then
                    newRow = Nothing
                End If
                _reportAdapter.Update(_reportTable)

                ' logged is reset for each version, so this message is written once per saved
                ' version.
                If logged = False Then
                    ReportingLog("Retrieving Version History information for '" & itm.Name & "' of version id " & ver.VersionId & "'", ReportingLogEventId.ItemLog)
                    logged = True
                End If
                ' The select command is rebuilt against the same connection and table after each
                ' update.
                _reportAdapter.SelectCommand = New System.Data.SqlClient.SqlCommand("SELECT * FROM " & _tableName, _connection)
                _reportAdapter.SelectCommand.Connection = _connection
            End If
            columnCount = columnCount + 1
        Next
        Exit Sub
' Every error resumes at the statement after the failing one, so one bad field leaves its column
' empty or partly formatted without stopping the other columns or versions.
L1:
        If (position = 0 Or position = 2) And Err.Number = 91 Then
            val = val
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetVersionHistoryDetails()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Parses a comma-separated reference whose first part holds an item position, second a web id
    ''' and third a list name, each after a colon; any exception, including a reference with fewer
    ''' than three parts, is swallowed.
    ''' </summary>
    Private Sub ResolveItemName(ByVal relatedItems As String, ByVal web As Microsoft.SharePoint.SPWeb)
        Try
            Dim sep() As String = New String(0) {","}
            Dim components() As String = relatedItems.Split(sep, StringSplitOptions.RemoveEmptyEntries)
            Dim componentInner As String
            Dim listName As String
            Dim spListItem As String

            ' Skips the colon and the character after it, then removes backslashes so the rest can
            ' be parsed as a Guid.
            componentInner = components(1).Substring((components(1).IndexOf(":")) + 2)

            componentInner = componentInner.Replace("\", "")
            ' Keeps the text between the colon and the last closing brace, without pipe
            ' characters.
            listName = components(2).Substring((components(2).IndexOf(":")) + 1)
            listName = listName.Substring(0, listName.LastIndexOf("}")).Replace("|", "")

            ' For example "ItemId:7" gives "7", which is later used as a position in the list's
            ' item collection.
            spListItem = components(0).Substring(components(0).IndexOf(":") + 1)
            Dim itemName As String
            Dim actualList As Microsoft.SharePoint.SPList
            ' Only the direct subwebs of web are searched, and each one is disposed in Finally
            ' whether or not it matched.
            For Each w1 As Microsoft.SharePoint.SPWeb In web.Webs
                Try
                    ' A component that is not a valid Guid throws inside the inner Try, so the
                    ' current subweb is still disposed before the outer Catch ends the search.
                    If Object.Equals(w1.ID, New Guid(componentInner)) Then
                        actualList = w1.Lists(listName)
                        itemName = actualList.Items(CInt(spListItem)).Name
                    End If
                Finally
                    w1.Dispose()
                End Try
            Next
        Catch ex As Exception

        End Try

    End Sub

End Class
