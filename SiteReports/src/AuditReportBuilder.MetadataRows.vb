' Writes one database row per SharePoint list item for a report, holding six fixed web, list and
' item columns followed by one column per requested field, and walks document library subfolders
' when moderation is on. FillReportRows reads the items returned by the caller's query, turns each
' field value into display text, saves each row through the shared data adapter and then collects
' the item's version history. ParseRelatedItems turns the raw related-items text into name(url)
' entries for FillReportRows, while ExportSubFolders repeats the row building folder by folder,
' recursively, showing a related-item count instead. All three use the class's current web, list,
' report table, adapter and connection, which must be set before they run, and both row builders
' stop early when IsCancellationRequested returns True.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports System.Xml
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region " Get Metadata Columns for Content Database "


    ''' <summary>
    ''' Searching the Document Library Column Name at each SubFolder Available on that
    ''' Document Library and also Storing content into the Database
    ''' </summary>
    Private Sub FillReportRows(ByVal _MetadaList As SPList, ByVal _Getview As SPView, ByVal _Listvaluestomanagecol As List(Of String), ByVal _ListvalueList As List(Of String), ByVal _MetaQuery As SPQuery)

        'If condition is used to check the selected list is Document Libray or List
        On Error GoTo ErrHandler
        Dim _BaseType As SPBaseType
        ' Records how far the current field value got (0 reading, 1 formatting, 2 reading the date
        ' schema, 3 done) so ErrHandler can decide whether an error is logged.
        Dim _Chk As Integer
        Dim folderch As Boolean = False
        Dim _MetadataFolderValue As SPListItemCollection = Nothing
        _BaseType = SPBaseType.GenericList
        _BaseType = _MetadaList.BaseType

        ' Whether moderation is on; after the items loop this decides whether subfolders are
        ' exported.
        Dim ContentType As Boolean = _MetadaList.EnableModeration
        ' Every branch below passes the same query to GetItems, so the item set depends only on
        ' _MetaQuery; the content type name and view attributes only choose which branch runs.
        If String.Equals(_contentTypeName, "Approve/reject Items", StringComparison.InvariantCultureIgnoreCase) And _BaseType = SPBaseType.DocumentLibrary Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf String.Equals(_contentTypeName, "My submissions", StringComparison.InvariantCultureIgnoreCase) And _BaseType = SPBaseType.DocumentLibrary Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query <> "<View><Query></Query></View>" And _MetaQuery.ViewAttributes = "Recursive" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query <> "<View><Query></Query></View>" And _MetaQuery.ViewAttributes <> "Recursive" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query = "<View><Query></Query></View>" And _MetaQuery.ViewAttributes = "Recursive" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query <> "<View><Query></Query></View>" And _MetaQuery.ViewAttributes = "Default" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query <> "<View><Query></Query></View>" And _MetaQuery.ViewAttributes <> "Default" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query = "<View><Query></Query></View>" And _MetaQuery.ViewAttributes = "" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        ElseIf _MetaQuery.Query = "<View><Query></Query></View>" And _MetaQuery.ViewAttributes = "Default" Then
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        Else
            _MetadataFolderValue = _MetadaList.GetItems(_MetaQuery)
        End If


        folderch = False
        ' Taken from the class's _list rather than _MetadaList; after the items loop its parent
        ' folder's subfolders are handed to ExportSubFolders.
        Dim _FolcollectionmetaData As SPFolderCollection = _list.RootFolder.SubFolders
        Dim _Metalistrowval As SPListItem = Nothing
        Dim _Tempspfield As String = ""
        Dim _tempviewvalue As String = ""
        Dim Viewcontent As String = ""

        If _MetadataFolderValue IsNot Nothing Then
            For Each _Metalistrowval In _MetadataFolderValue
                '  Creates a table row for each spitems

                Dim _Tablerow As DataRow = _reportTable.NewRow
                ' Field values start at column index 6 and advance by one per requested field, so
                ' the order of _Listvaluestomanagecol must match the order of the report table's
                ' field columns.
                Dim collen As Int32 = 6
                ' statusShown is recreated for every item, so the progress message below is logged
                ' once per item.
                Dim statusShown As Boolean = False
                For Each Viewcontent In _Listvaluestomanagecol
                    'Improved the performance of the program bind the value directly to datatable and update directly.
                    If IsCancellationRequested() Then
                        ' Leaving here drops the row being built: it is never added or saved, and
                        ' no later items, versions or folders are read.
                        Exit Sub
                    End If
                    ' The six fixed columns are rewritten for every field in the loop with the
                    ' same values each time.
                    _Tablerow("Web URL") = _web.Url
                    _Tablerow("Web Title") = _web.Title
                    _Tablerow("List URL") = _list.RootFolder.ServerRelativeUrl
                    _Tablerow("List Name") = _list.Title
                    _Tablerow("Item URL") = _Metalistrowval.Url
                    _Tablerow("Item Name") = _Metalistrowval.Name
                    Dim _Columnnamesalone As String
                    Dim _SpFieldColumn As SPField
                    Dim _ItemFieldType As SPFieldType
                    _Columnnamesalone = GetFieldDisplayName(Viewcontent, _MetadaList)
                    _ItemFieldType = _Metalistrowval.Fields.Item(_Columnnamesalone).Type
                    _SpFieldColumn = _Metalistrowval.Fields.Item(_Columnnamesalone)
                    _Chk = 0
                    _Tempspfield = ""
                    ' Related items stored with an Invalid field type are resolved to names and
                    ' URLs by ParseRelatedItems, one entry per line.
                    If Viewcontent = "RelatedItems" AndAlso _ItemFieldType = SPFieldType.Invalid Then
                        Dim RelatedItemIDCollection As List(Of String) = New List(Of String)
                        Dim CustomWeb As SPWeb = Nothing
                        _Tempspfield = _Metalistrowval.Item(Viewcontent).ToString
                        ParseRelatedItems(_web, _Tempspfield, RelatedItemIDCollection)
                        _Tempspfield = String.Empty
                        For Each RelatedItemValue As String In RelatedItemIDCollection
                            _Tempspfield = _Tempspfield & vbCrLf & RelatedItemValue
                        Next
                        If _Tempspfield.StartsWith(";") Then
                            _Tempspfield = _Tempspfield.TrimStart(";")
                        End If
                        ' Each entry was appended after a line break, so entries A and B give CRLF
                        ' A CRLF B; cutting the first two characters leaves A CRLF B.
                        If _Tempspfield.StartsWith(vbCrLf) Then
                            _Tempspfield = _Tempspfield.Substring(_Tempspfield.IndexOf(vbCrLf) + 2)
                        End If
                    Else
                        If _ItemFieldType = SPFieldType.Invalid Then
                            _Tempspfield = _Metalistrowval.GetFormattedValue(Viewcontent).ToString()
                        Else
                            ' A field with no value makes ToString fail with error 91; ErrHandler
                            ' then fills a fallback for the icon and type columns and Resume Next
                            ' carries on with that value.
                            _Tempspfield = _Metalistrowval.Item(Viewcontent).ToString()
                        End If
                    End If
                    _Chk = 1
                    If _Tempspfield <> "" Then
                        ' Only non-empty values are formatted, first by field type through
                        ' FormatFieldValue, then by column name through FormatColumnValue.
                        _Tempspfield = FormatFieldValue(Viewcontent, _Tempspfield, _ItemFieldType, _SpFieldColumn, _Metalistrowval)
                        _Tempspfield = FormatColumnValue(Viewcontent, _Tempspfield, _Metalistrowval)
                        If _ItemFieldType = SPFieldType.DateTime Then
                            If IsDate(_Tempspfield) Then
                                ' DateTime.Parse gives an unspecified kind, which ToLocalTime
                                ' treats as UTC, so the stored text is the server's local time in
                                ' the current culture's format.
                                Dim FinalDateTime As DateTime = DateTime.Parse(_Tempspfield)
                                FinalDateTime = FinalDateTime.ToLocalTime()
                                _Tempspfield = FinalDateTime.ToString
                                Dim _SchemaBuilding As New XmlDocument
                                ' With no resolver, loading the field schema resolves no external
                                ' entities or DTDs.
                                _SchemaBuilding.XmlResolver = Nothing
                                _SchemaBuilding.LoadXml(_SpFieldColumn.SchemaXml)
                                Dim _Schemanodemanage As New XmlDocument
                                _Schemanodemanage.XmlResolver = Nothing
                                _Schemanodemanage.LoadXml(_SchemaBuilding.InnerXml)
                                _Chk = 2
                                ' A schema without a Format attribute makes this lookup raise
                                ' error 91 while _Chk is 2, which ErrHandler passes over without
                                ' logging.
                                If _Schemanodemanage.Item("Field").Attributes("Format").InnerText <> "" Then
                                    folderch = True
                                    Dim GetdateType As String = _Schemanodemanage.Item("Field").Attributes("Format").InnerText
                                    Select Case GetdateType
                                        Case "DateOnly"
                                            ' For date-only fields everything from the first space
                                            ' is dropped, so text of the form d/m/yyyy h:mm:ss
                                            ' keeps only d/m/yyyy; this relies on the culture's
                                            ' pattern putting the time after a space.
                                            If _Tempspfield.Contains(" ") Then
                                                _Tempspfield = _Tempspfield.Substring(0, _Tempspfield.IndexOf(" "))
                                            End If
                                        Case Else
                                            _Tempspfield = _Tempspfield
                                    End Select
                                    GetdateType = ""
                                End If
                                _Chk = 3
                            End If
                        End If
                        ' And binds tighter than Or, so empty div markup is cleared when the
                        ' column is Body or BodyAndMore or the field type is Note or Text.
                        If (_Tempspfield = "<div></div>") And Viewcontent = "Body" Or (_Tempspfield = "<div></div>") And Viewcontent = "BodyAndMore" Or (_Tempspfield = "<div></div>") And _ItemFieldType = SPFieldType.Note Or (_Tempspfield = "<div></div>") And _ItemFieldType = SPFieldType.Text Then
                            _Tempspfield = ""
                        End If
                    End If
                    ' Written even when empty, so every requested field keeps its column position.
                    _Tablerow(collen) = _Tempspfield
                    collen = collen + 1
                    _Tempspfield = ""
                Next
                ' Each item is saved on its own: Update inserts the pending row and Rows.Clear
                ' empties the table so the next Update sends only the next item.
                _reportTable.Rows.Add(_Tablerow)
                If _Tablerow IsNot Nothing Then
                    _Tablerow = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If statusShown = False Then
                    UpdateStatus("Retrieving " & _reportLabel & " information for '" & _MetadaList.Title & "' in '" & _Metalistrowval.Name & "'", 0)
                    statusShown = True
                End If
                ' Rebuilt on the shared _connection after every item, selecting all columns of
                ' _tableName.
                _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName, _connection)
                _reportAdapter.SelectCommand.Connection = _connection
                ' Version history is gathered for every item that has versions, after its current
                ' row is saved.
                Dim itemVersions As SPListItemVersionCollection = _Metalistrowval.Versions
                If itemVersions IsNot Nothing Then
                    If itemVersions.Count > 0 Then
                        GetVersionHistoryDetails2(itemVersions, _Metalistrowval, _Listvaluestomanagecol, _MetadaList)
                    End If
                End If
            Next
            ' Only moderated document libraries whose content type name is one of the two approval
            ' views get their folders walked; both cases pass the same arguments.
            If _BaseType = SPBaseType.DocumentLibrary Then
                If ContentType = True Then
                    If _contentTypeName = "Approve/reject Items" Then
                        If _FolcollectionmetaData.Folder.SubFolders.Count > 0 Then
                            ExportSubFolders(_FolcollectionmetaData.Folder.SubFolders, _MetaQuery, _MetadaList, _Listvaluestomanagecol)
                        End If
                    End If
                    If _contentTypeName = "My submissions" Then
                        If _FolcollectionmetaData.Folder.SubFolders.Count > 0 Then
                            ExportSubFolders(_FolcollectionmetaData.Folder.SubFolders, _MetaQuery, _MetadaList, _Listvaluestomanagecol)
                        End If
                    End If
                End If
            End If
        End If
        Exit Sub
' Any error in the method lands here and Resume Next continues with the statement after the
' failing one, so one bad field leaves its column with whatever _Tempspfield holds instead of
' ending the report.
ErrHandler:
        'In some folder item columns contain null values for the particular column
        'and this case arises while viewing the whole columns value for list but if the particular column contains
        ' null value it is fine we gets value "".
        If _Tempspfield = "" Then
            ' DocIcon, FileType and File_x0020_Type get the same fallback: a value that could not
            ' be read is labelled from the item's content type ID.
            If Viewcontent = "DocIcon" Then
                Dim _ConType_cont As SPContentTypeId
                _ConType_cont = _Metalistrowval.ContentTypeId
                ' 0x0120D is tested before 0x0120 because any ID containing the first also
                ' contains the second; Contains matches at any position of the ID text.
                If _ConType_cont.ToString().Contains("0x0120D") Then
                    _Tempspfield = "Document Collection"
                ElseIf _ConType_cont.ToString().Contains("0x0120") Then
                    _Tempspfield = "Folder"
                Else
                    _Tempspfield = ""
                End If
            ElseIf Viewcontent = "FileType" Then
                Dim _ConType_cont As SPContentTypeId
                _ConType_cont = _Metalistrowval.ContentTypeId
                If _ConType_cont.ToString().Contains("0x0120D") Then
                    _Tempspfield = "Document Collection"
                ElseIf _ConType_cont.ToString().Contains("0x0120") Then
                    _Tempspfield = "Folder"
                Else
                    _Tempspfield = ""
                End If
            ElseIf Viewcontent = "File_x0020_Type" Then
                Dim _ConType_cont As SPContentTypeId
                _ConType_cont = _Metalistrowval.ContentTypeId
                If _ConType_cont.ToString().Contains("0x0120D") Then
                    _Tempspfield = "Document Collection"
                ElseIf _ConType_cont.ToString().Contains("0x0120") Then
                    _Tempspfield = "Folder"
                Else
                    _Tempspfield = ""
                End If
            End If
        End If
        'Ignoring the Folder metadata Exceptions
        If _Chk = 0 Then
            If Err.Number = 91 Then
                _Tempspfield = _Tempspfield
            End If
        ElseIf _Chk = 2 Then
            If Err.Number = 91 Then
                _Tempspfield = _Tempspfield
            End If
        Else
            _Tempspfield = _Tempspfield
            ' Reached when _Chk is neither 0 nor 2, such as a failure in FormatFieldValue after
            ' _Chk became 1; errors at 0 or 2 go unlogged whatever their number.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetMetadata()", Err.Number & vbTab & Err.Erl & vbTab & vbTab & Err.Erl & vbTab & Err.Description & vbTab & _web.Url)
        End If
        ' Continues after the failing statement with the field loop still running.
        Resume Next

    End Sub
    ''' <summary>
    ''' Retreiving the Related Item Name From the SPListItem Collection.
    ''' </summary>
    ''' <param name="_webrel"></param>
    ''' <param name="Relatedtxt"></param>
    ''' <param name="_Relatedlistcollection"></param>
    ''' <remarks></remarks>
    Private Sub ParseRelatedItems(ByVal _webrel As SPWeb, ByVal Relatedtxt As String, ByRef _Relatedlistcollection As List(Of String))
        ' On any error the handler logs and the method ends, so entries added before the failing
        ' segment stay in _Relatedlistcollection and the rest are dropped.
        On Error GoTo Errhandler
        Relatedtxt = Relatedtxt.Replace("[", "")
        Relatedtxt = Relatedtxt.Replace("]", "")
        ' Removing brackets and splitting on closing braces gives one segment per related item,
        ' and RemoveEmptyEntries drops the empty piece after the last brace; text such as
        ' [{a},{b}] gives {a and ,{b.
        Dim _TotalRelatedItems() As String = Relatedtxt.Split(New String() {"}"}, StringSplitOptions.RemoveEmptyEntries)
        For i As Int32 = 0 To _TotalRelatedItems.Count - 1
            ' Segments after the first begin with the comma that separated the objects.
            If _TotalRelatedItems(i).StartsWith(",") Then
                _TotalRelatedItems(i) = _TotalRelatedItems(i).TrimStart(",")
            End If
            Dim _SplitValues As String = _TotalRelatedItems(i)
            ' Fields are read by position, each as the text after its first colon with quotes
            ' removed: the first is the item ID, the second the web ID, the third the list ID. A
            ' segment like {"x":7,"y":null,"z":"g" gives item 7, web null, list g; a value holding
            ' a comma would shift the positions.
            Dim _Finalmeta() As String = _SplitValues.Split(",")
            Dim _TitleValues As String = _Finalmeta(1).Substring(_Finalmeta(1).IndexOf(":") + 1)
            _TitleValues = _TitleValues.Replace("""", "")
            Dim _ListIdVal As String = _Finalmeta(2).Substring(_Finalmeta(2).IndexOf(":") + 1)
            _ListIdVal = _ListIdVal.Replace("""", "")
            Dim _ItemIdValues As String = _Finalmeta(0).Substring(_Finalmeta(0).IndexOf(":") + 1)
            _ItemIdValues = _ItemIdValues.Replace("""", "")
            'Adding Child Web Title and List Name Here.
            If (Not String.Equals(_TitleValues, "null", StringComparison.InvariantCultureIgnoreCase)) Then
                ' A web ID equal to _currentWeb's ID reads from that web directly; any other ID is
                ' opened as a child web of _currentWeb.
                If (Not String.Equals(_currentWeb.ID.ToString(), _TitleValues, StringComparison.InvariantCultureIgnoreCase)) Then
                    Dim _SubWeb As SPWeb = _currentWeb.Webs(New Guid(_TitleValues))
                    ' The item is fetched twice, once for its name and once for its URL; each
                    ' entry has the form name(web URL/item URL).
                    Dim _ItemName As String = _SubWeb.Lists(New Guid(_ListIdVal)).GetItemById(Integer.Parse(_ItemIdValues)).Name
                    Dim _ListName As String = _SubWeb.Url & "/" & _SubWeb.Lists(New Guid(_ListIdVal)).GetItemById(Integer.Parse(_ItemIdValues)).Url
                    ' The child web is disposed after both reads; _currentWeb is left open.
                    _SubWeb.Dispose()
                    _Relatedlistcollection.Add(_ItemName & "(" & _ListName & ")")
                Else
                    Dim _ItemName As String = _currentWeb.Lists(New Guid(_ListIdVal)).GetItemById(Integer.Parse(_ItemIdValues)).Name
                    Dim _ListName As String = _currentWeb.Url & "/" & _currentWeb.Lists(New Guid(_ListIdVal)).GetItemById(Integer.Parse(_ItemIdValues)).Url
                    _Relatedlistcollection.Add(_ItemName & "(" & _ListName & ")")
                End If
            Else
                Dim _ItemNames As String = _list.GetItemById(Integer.Parse(_ItemIdValues)).Name
                Dim _ListNames As String = _web.Url & "/" & _list.GetItemById(Integer.Parse(_ItemIdValues)).Url
                _Relatedlistcollection.Add(_ItemNames & "(" & _ListNames & ")")
            End If
        Next
        Exit Sub
Errhandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetRelatedItemsName()", Err.Number.ToString + vbTab + Err.Description + vbTab + _web.Url)
    End Sub
    ''' <summary>
    ''' All the Metadata Values are Retreived through Recursive function from the collection of SPFolder which exist from List root to lowest 
    ''' level Where the Item Exist.Retreiving the Subfolder values in Document Library(Folders).
    ''' </summary>
    ''' <param name="listFolders"></param>
    ''' <param name="_Metaquery"></param>
    ''' <param name="_ErrorlistName"></param>
    ''' <param name="_Listvaluestomanagecol"></param>
    ''' <remarks></remarks>
    Private Sub ExportSubFolders(ByVal listFolders As SPFolderCollection, ByVal _Metaquery As SPQuery, ByVal _ErrorlistName As SPList, ByVal _Listvaluestomanagecol As List(Of String))
        ' loop through the list of folders in the passed in folder collection
        Dim _check As Int32
        ' Each folder is handled in order, its own items first and then its subfolders through a
        ' recursive call, so the walk is depth first.
        For Each foldersMeta As SPFolder In listFolders
            UpdateStatus("Retrieving folders information for '" & _ErrorlistName.Title & "' in '" & foldersMeta.Name & "'", 0)
            'adding new folder to the each item so i used the query again and again to add the each folder name for each item.
            _Metaquery.Folder = foldersMeta
            Dim FolderItemCollection As SPListItemCollection
            ' Folder is set on the shared query object, so the caller's query still points at the
            ' last folder visited after this returns; items come from _list, not from
            ' _ErrorlistName.
            FolderItemCollection = _list.GetItems(_Metaquery)
            Dim _FinalContent As String = ""
            Dim _FinalBaseType As SPBaseType
            _FinalBaseType = _list.BaseType
            Dim Listfolderitem As SPListItem
            For Each Listfolderitem In FolderItemCollection
                Dim _SubfolderDatatable As DataRow = _reportTable.NewRow
                ' Field values start at column index 6, matching FillReportRows.
                Dim _Cellnumsin As Int32 = 6
                'get the selected column value 
                For Each _Finalselectcom As String In _Listvaluestomanagecol
                    ' A True result from IsCancellationRequested leaves only this call. Any recursive callers carry
                    ' on with their remaining folders.
                    If IsCancellationRequested() Then
                        Exit Sub
                    End If
                    _SubfolderDatatable("Web URL") = _web.Url
                    _SubfolderDatatable("Web Title") = _web.Title
                    _SubfolderDatatable("List URL") = _list.RootFolder.ServerRelativeUrl
                    _SubfolderDatatable("List Name") = _list.Title
                    _SubfolderDatatable("Item URL") = Listfolderitem.Url
                    _SubfolderDatatable("Item Name") = Listfolderitem.Name
                    ' Errors are caught per field here, so a failure affects only that column and
                    ' the loop continues with the next field.
                    Try
                        Dim _Finalcolumnwithoutview As String = GetFieldDisplayName(_Finalselectcom, _ErrorlistName)
                        Dim _ContentTypeSingleItem As SPFieldType = Listfolderitem.Fields.Item(_Finalcolumnwithoutview).Type
                        Dim _AssignmetadtaFolder As SPField = Listfolderitem.Fields.Item(_Finalcolumnwithoutview)
                        _FinalContent = ""
                        _check = 0
                        If _Finalselectcom = "RelatedItems" AndAlso _ContentTypeSingleItem = SPFieldType.Invalid Then
                            ' Related items are counted rather than resolved; the value is an
                            ' Object, so its Contains and Trim calls bind at run time and an empty
                            ' field raises an error the Catch handles.
                            Dim _FinalRelatedItemCount As Object = Listfolderitem.Item(_Finalselectcom)
                            If _FinalRelatedItemCount.Contains("[") AndAlso _FinalRelatedItemCount.Contains("]") Then
                                _FinalRelatedItemCount = _FinalRelatedItemCount.TrimStart("[, ")
                                _FinalRelatedItemCount = _FinalRelatedItemCount.TrimEnd("], ")
                            End If
                            Dim _FinalTotal As Int32 = 0
                            Dim _finasplit() As String = Nothing
                            _FinalContent = _FinalRelatedItemCount.ToString()
                            If Not String.IsNullOrEmpty(_FinalContent) Then
                                If _FinalContent.Contains("}") Then
                                    ' Splitting on } yields one more piece than there are braces,
                                    ' so the count is the number of related objects: {..},{..}
                                    ' splits into three pieces and gives 2 related items.
                                    _finasplit = _FinalContent.Split("}")
                                    If _finasplit.Count <= 0 Then
                                        _FinalTotal = 0
                                    Else
                                        _FinalTotal = _finasplit.Count - 1
                                    End If
                                End If
                            Else
                                ' Empty content, or content with no closing brace, counts as 0.
                                _FinalTotal = 0
                            End If
                            ' Counts of 0 or 1 use the singular word, giving for example 0 related
                            ' item.
                            _FinalContent = IIf(_FinalTotal <= 1, _FinalTotal.ToString & " related item", _FinalTotal.ToString & " related items")
                        Else
                            ' A missing value throws here with _check still 0, so the Catch
                            ' empties the column, or writes Folder for DocIcon, without logging.
                            _FinalContent = Listfolderitem.Item(_Finalselectcom).ToString()
                        End If
                        _check = 1
                        If _FinalContent <> "" Then
                            _FinalContent = FormatFieldValue(_Finalselectcom, _FinalContent, _ContentTypeSingleItem, _AssignmetadtaFolder, Listfolderitem)
                            _FinalContent = FormatColumnValue(_Finalselectcom, _FinalContent, Listfolderitem)
                            If _ContentTypeSingleItem = SPFieldType.DateTime Then
                                ' No IsDate test here: text that will not parse throws with _check
                                ' at 1, so the Catch logs it and empties the column.
                                Dim FinalDateTime As DateTime = DateTime.Parse(_FinalContent)
                                FinalDateTime = FinalDateTime.ToLocalTime()
                                _FinalContent = FinalDateTime.ToString
                                Dim _AssignFeildDoc As New XmlDocument
                                _AssignFeildDoc.XmlResolver = Nothing
                                _AssignFeildDoc.LoadXml(_AssignmetadtaFolder.SchemaXml)
                                Dim _AssignningNodeDoc As New XmlDocument
                                _AssignningNodeDoc.XmlResolver = Nothing
                                _AssignningNodeDoc.LoadXml(_AssignFeildDoc.InnerXml)
                                _check = 2
                                ' A missing Format attribute throws inside these inner Try blocks,
                                ' which keep the local-time text unchanged.
                                Try
                                    If _AssignningNodeDoc.Item("Field").Attributes("Format").InnerText <> "" Then
                                        Dim MetaType As String = ""
                                        Try
                                            MetaType = _AssignningNodeDoc.Item("Field").Attributes("Format").InnerText
                                            Select Case MetaType
                                                Case "DateOnly"
                                                    'Skipping the Time Value.
                                                    If _FinalContent.Contains(" ") Then
                                                        _FinalContent = _FinalContent.Substring(0, _FinalContent.IndexOf(" "))
                                                    End If
                                                Case Else
                                                    _FinalContent = _FinalContent
                                            End Select
                                            MetaType = ""
                                        Catch ex As Exception
                                            _FinalContent = _FinalContent
                                        End Try
                                    End If
                                Catch ex As Exception
                                    _FinalContent = _FinalContent
                                End Try
                                _check = 3
                            End If
                        End If
                        ' An empty DocIcon value falls back to the item's content type name.
                        If _FinalContent = "" And _Finalselectcom = "DocIcon" Then
                            _FinalContent = Listfolderitem.ContentType.Name
                        End If
                    Catch ex As Exception
                        Dim metaflag As Boolean = False
                        If _Finalselectcom = "DocIcon" Then
                            _FinalContent = "Folder"
                            metaflag = True
                        Else
                            _FinalContent = ""
                        End If
                        ' As in FillReportRows, errors at _check 0 or 2 are not logged whatever
                        ' their number.
                        If _check = 0 Then
                            If Err.Number = 91 Then
                                _FinalContent = _FinalContent
                            End If
                        ElseIf _check = 2 Then
                            If Err.Number = 91 Then
                                _FinalContent = _FinalContent
                            End If
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "SubFoldersInViews()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
                        End If
                    End Try
                    _SubfolderDatatable(_Cellnumsin) = _FinalContent
                    _Cellnumsin = _Cellnumsin + 1
                    _FinalContent = ""
                Next
                ' The row is saved at once through the shared adapter; unlike FillReportRows, rows
                ' are not cleared from _reportTable here.
                _reportTable.Rows.Add(_SubfolderDatatable)
                If _SubfolderDatatable IsNot Nothing Then
                    _SubfolderDatatable = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                'Reporting Module Related Code : Get the Versioning information
                Dim folderItemVersions As SPListItemVersionCollection = Listfolderitem.Versions
                'i added the condition due to performance issue
                If Listfolderitem.GetFormattedValue("ContentType") = _contentTypeName Then
                    If folderItemVersions IsNot Nothing Then
                        If folderItemVersions.Count > 0 Then
                            GetVersionHistoryDetails2(folderItemVersions, Listfolderitem, _Listvaluestomanagecol, _ErrorlistName)
                        End If
                    End If
                End If
            Next
            'close items foreach
            If foldersMeta.SubFolders.Count <> 0 Then
                ' The recursive call passes _list as the list argument, so deeper status messages
                ' and field name lookups use _list, with the same query object and column list.
                ExportSubFolders(foldersMeta.SubFolders, _Metaquery, _list, _Listvaluestomanagecol)
            End If
        Next
        ' close folder foreach
    End Sub
#End Region

End Class
