' Writers moved out of AuditReportBuilder.RoleAssignments.vb (List Item Metadata). SiteUsageReports builds them
' into its AuditReportGenerator; SiteReports' copy of the class is not built. SiteReports' GenerateReport2 is named
' GenerateListItemMetadata here, as AuditReportGenerator has a GenerateReport2 of its own.
Partial Public Class AuditReportGenerator

    ''' <summary>
    ''' Does the list item metadata report. In scope mode 3 it matches _contentTypeName against the
    ''' views of _list or, failing that, against its content types, and writes one list. In other
    ''' modes it walks every list of _web through EnumerateLists2. With On Error Resume Next, a
    ''' failing statement is skipped and the next one runs.
    ''' </summary>
    Private Sub GenerateListItemMetadata()
        On Error Resume Next
        Dim rootWebs As Object
        Dim objSiteCollection As SPWebCollection = New SPSite(_siteUrl).AllWebs()
        ' The Where/Select query is lazy, so it only runs when the loop below enumerates it.
        rootWebs = CType(objSiteCollection, IEnumerable(Of SPWeb)).Where(New Func(Of SPWeb, Boolean)(AddressOf IsRootWeb)).Select(New Func(Of SPWeb, SPWeb)(AddressOf ReturnWeb))

        If Not rootWebs Is Nothing Then
            Dim objSPSite As SPWeb
            For Each objSPSite In rootWebs
                ' Each web the query yields overwrites _currentWeb, so the last one wins.
                _currentWeb = objSPSite
            Next
        End If
        If _scopeMode = 3 Then
            If CheckNullOrEmptyListview() Then
                Exit Sub
            End If
            Dim dtColumns As New System.Collections.Generic.List(Of String)(3)
            Dim listMetadataType As String = ""
            Dim objViewFields As SPViewFieldCollection = Nothing
            ' The match ignores case and does not stop at the first hit, so the last matching view
            ' wins. Its exact title is written back, so "all items" becomes "All Items" for the
            ' lookup by title in WriteListViewMetadata.
            For Each objView As SPView In _list.Views
                If String.Equals(objView.Title, _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                    objViewFields = objView.ViewFields
                    _contentTypeName = objView.Title
                End If
            Next
            ' Only two cases write anything: a matched view when ReportName is exactly "View", or
            ' no matched view when ReportName is anything else.
            If Not objViewFields Is Nothing And String.Equals(ReportName, "View") Then
                WriteListViewMetadata(_web, _list, objViewFields)
            ElseIf objViewFields Is Nothing And Not String.Equals(ReportName, "View") Then
                Dim objFields As SPFieldCollection = Nothing
                Dim objContentTypes As SPContentTypeCollection
                objContentTypes = _list.ContentTypes
                For Each objContentType As SPContentType In objContentTypes
                    If String.Equals(objContentType.Name, _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                        _contentTypeName = objContentType.Name
                        objFields = objContentType.Fields
                    End If
                Next
                ' Only visible fields are kept, by internal name, and _UIVersionString is added
                ' once if the content type lacks it.
                Dim lstFieldsTitle As New List(Of String)
                For Each objField As SPField In objFields
                    If Not objField.Hidden Then
                        lstFieldsTitle.Add(objField.InternalName)
                    End If
                Next
                If Not lstFieldsTitle.Contains("_UIVersionString") Then
                    lstFieldsTitle.Add("_UIVersionString")
                End If
                WriteContentTypeMetadata(_web, _list, lstFieldsTitle)
            End If
        Else
            ' Any scope mode other than 3 reports on every list of _web.
            Dim objWebCollection As SPListCollection = _web.Lists
            EnumerateLists2(_web, objWebCollection, Nothing, Nothing)

            objWebCollection = Nothing
        End If
        ' _web is disposed on every path, so it must not be used after this call.
        If Not _web Is Nothing Then
            _web.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Turns the view's field names plus _UIVersionString into a column list. It wraps the view's
    ''' own query as a View XML query and hands both to FillReportRows with an empty second field
    ''' list. Errors are logged with the web URL and execution resumes after the failing statement.
    ''' </summary>
    Private Sub WriteListViewMetadata(ByVal objWeb As SPWeb, ByVal objList As SPList, Optional ByVal objViewFields As SPViewFieldCollection = Nothing)
        On Error GoTo ErrLine
        If CheckNullOrEmptyListview() Then
            Exit Sub
        End If
        Dim strViewColumn As String
        strViewColumn = _contentTypeName
        Dim strColumnName As String
        Dim ViewFields As New List(Of String)()
        Dim lstFields As New List(Of String)()
        strColumnName = ""
        Dim intStartValue As Integer = 0
        Dim i As Integer
        Dim objView As SPView
        Dim objQuery As SPQuery
        Dim strViewFields As String
        Dim strViewScope As String
        For i = intStartValue To objViewFields.Count - 1
            strColumnName = strColumnName & objViewFields(i) & "|"
            ViewFields.Add(objViewFields(i))
        Next
        If Not ViewFields.Contains("_UIVersionString") Then
            ViewFields.Add("_UIVersionString")
        End If
        ' This looks the view up by title, which relies on _contentTypeName carrying the exact
        ' title set in GenerateListItemMetadata.
        objView = _list.Views(_contentTypeName)
        strViewFields = "<View><Query>"
        strViewScope = ""
        ' A view Query of "<Where>…</Where>" becomes
        ' "<View><Query><Where>…</Where></Query></View>", which is used for both Query and
        ' ViewXml.
        Dim Xmlquery As String = strViewFields & objView.Query & "</Query></View>"
        ' The scope's enum name goes into ViewAttributes as it is.
        strViewScope = objView.Scope.ToString
        objQuery = New Microsoft.SharePoint.SPQuery()
        objQuery.Query = Xmlquery
        objQuery.ViewAttributes = strViewScope
        objQuery.ViewXml = Xmlquery
        FillReportRows(objList, objView, ViewFields, lstFields, objQuery)
        Exit Sub
ErrLine:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListMetadataInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Resume Next
    End Sub
End Class
